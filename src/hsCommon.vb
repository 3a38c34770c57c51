Option Explicit On
Option Strict Off

Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Logging
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Net

''' <summary>
''' Shared start-up, device-creation and utility code for a HomeSeer plugin that maps MQTT topics to
''' HomeSeer devices and features. InitHW runs first: InitialInit restores the INI file from a
''' backup when it is missing or lacks a version key and loads settings, then the topic dictionaries
''' are rebuilt and loaded, and BackgroundInitialization is queued to finish the slower setup and
''' set gInitializationComplete. Loops here that walk MQTTReceiveDictionary or MQTTSendDictionary
''' push a marker on a protection stack and Reset the matching lock event, then pop and Set it
''' afterwards. New features flow through InitNewSensor, FindParentTopic, CreateParent, NewParent
''' and UseNextVirtualDevice.
''' </summary>
Module hsCommon
    ''' <summary>
    ''' eEventType values are the codes RegisterEvents takes: 1 value change, 2 string change,
    ''' 4 value set. PluginDevice values are those stored in MqttReport.PluginDevice: 0 a
    ''' non-plugin device, 1 a plugin feature, 2 a parent.
    ''' </summary>
    Public Class Enums
        Public Enum eEventType
            ET_DEVICE = 1
            ET_POLL = 2
            ET_CONTROL = 4
        End Enum
        Public Enum PluginDevice
            Unconnected = 0
            Field = 1
            Parent_Link = 2
        End Enum
    End Class

    ''' <summary>
    ''' Starts a program from the plugin's folder under the HomeSeer bin directory and returns its
    ''' process id. On Linux it runs as sudo mono with the full path, so the target must be a .NET
    ''' executable mono can load; a failure there is written to the debug trace and the function
    ''' returns 0, the Integer default. On other hosts the file is started directly and an exception
    ''' from Process.Start reaches the caller.
    ''' </summary>
    Public Function StartProcess(programName As String) As Integer

        Dim StartInfo As ProcessStartInfo
        Dim AirTouchProcess As Process

        If gLinux Then
            Try
                StartInfo = New ProcessStartInfo With {
                    .FileName = "sudo",
                    .Arguments = "mono " & gHomeseerPath & slash & "bin" & slash & PLUGIN_NAME & slash & programName,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                AirTouchProcess = Process.Start(StartInfo)
                StartProcess = AirTouchProcess.Id
            Catch ex As Exception
                hsWritelogEx("branelorMQTT Debug", "StartProcess", ex)
            End Try
        Else
            StartInfo = New ProcessStartInfo With {
                .FileName = gHomeseerPath & slash & "bin" & slash & PLUGIN_NAME & slash & programName,
                .UseShellExecute = False,
                .CreateNoWindow = True
            }
            AirTouchProcess = Process.Start(StartInfo)
            StartProcess = AirTouchProcess.Id
        End If
    End Function

    ''' <summary>
    ''' Returns the DNS host name, or a constant literal if the lookup throws. InitHW puts the
    ''' result at the front of PUBLISH_NAME, so every host that hits the fallback publishes under
    ''' the same first topic level.
    ''' </summary>
    Public Function GetThisComputerName() As String
        Try
            GetThisComputerName = System.Net.Dns.GetHostName()
        Catch Ex As Exception
            GetThisComputerName = "Debian"
        End Try
    End Function
    ''' <summary>
    ''' Returns only the HomeSeer Name property of a ref; GetDeviceName is the variant that prefixes
    ''' Location.
    ''' </summary>
    Public Function hsDeviceString(ByVal iRef As Integer) As String
        hsDeviceString = CStr(hs.GetPropertyByRef(iRef, EProperty.Name))
    End Function
    ''' <summary>
    ''' Appends one line to the plugin trace file, opening the trace on the first call after InitHW
    ''' clears gTraceFileOpened. A pending VB Err is appended with its Erl line only on non-Linux
    ''' hosts, and it is not cleared here, unlike in hsWritelog. Nothing is written once gShutdown2
    ''' is set, and every exception inside is swallowed so a logging call does not throw.
    ''' </summary>
    Public Sub hsWritelogFile(sName As String, Optional sName2 As String = "")
        Try
            If gShutdown2 Then Exit Sub
            Dim sEr As String = ""
            If Err.Number <> 0 Then
                If gLinux = False Then
                    sEr = Erl() & " " & Err.Description
                End If
            End If
            If gTraceFileOpened = False Then
                gTraceFileOpened = True
                EnableTrace = True
                StartTrace()
            End If
            WriteTrace(sName & " " & sName2 & " " & sEr)
        Catch Ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Logs an exception with its stack trace and message. When s1 is the debug tag the entry goes
    ''' to the trace file, and only while gDebugLog is on; any other s1 sends it to the HomeSeer log
    ''' at Info level unless gShutdown is set. s1 is used only for this routing and is not written.
    ''' If composing or writing fails, s2 and the original message go to the console instead.
    ''' </summary>
    Public Sub hsWritelogEx(ByVal s1 As String, ByVal s2 As String, ex As Exception)
        Try
            Dim sWhere As String = StackTrace(ex) & " " & ex.Message
            If s1 = "branelorMQTT Debug" Then
                If gDebugLog Then hsWritelogFile(s2, sWhere)
                Exit Sub
            End If
            If Not gShutdown Then
                hs.WriteLog(ELogType.Info, s2 & " " & sWhere, PLUGIN_NAME, "")
            End If
        Catch ex2 As Exception
            Console.WriteLine(s2 & " " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Plain-text counterpart of hsWritelogEx with the same routing by s1. A pending VB Err becomes
    ''' " Line n description" and is cleared, so the next call does not repeat it; because the clear
    ''' happens first, the debug-tag branch writes s2 to the trace without that text. Any exception
    ''' is swallowed.
    ''' </summary>
    Public Sub hsWritelog(ByVal s1 As String, ByVal s2 As String)
        Try
            Dim sEr As String
            If Err.Number <> 0 Then
                sEr = " Line " & CStr(Erl()) & " " & Err.Description
                Err.Clear()
            Else
                sEr = ""
            End If
            If s1 = "branelorMQTT Debug" Then
                If gDebugLog Then hsWritelogFile(s2)
                Exit Sub
            End If
            If Not gShutdown Then
                hs.WriteLog(ELogType.Info, s2 & " " & sEr, PLUGIN_NAME, "")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates the directory part of a file path, everything before the last slash separator, so
    ''' for dir &amp; slash &amp; name it creates dir and any missing ancestors. A path with no
    ''' separator makes LastIndexOf return -1, Substring throws, and the error is logged rather than
    ''' raised.
    ''' </summary>
    Public Sub CreateFolders(s As String)
        Try
            System.IO.Directory.CreateDirectory(s.Substring(0, s.LastIndexOf(slash)))
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, " CreateFolders " & s, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Validates the plugin INI, loads general and backup settings into globals, and returns an
    ''' empty string on success or an error text that stops InitHW. A file counts as valid when it
    ''' contains "Version=", which BackgroundInitialization writes near its end. Recovery tries the
    ''' .bak copy beside the file first, then the Config.zip in the newest dated folder under the
    ''' backup root recorded in the .path file. The .path file is rewritten from BackupDatabase only
    ''' after recovery, so recovery uses the root saved by the previous run.
    ''' </summary>
    Private Function InitialInit() As String
        Try
            Dim sPath As String, bInit As Boolean, sError As String, sSetting As String, sConfig As String = ""
            Dim sVersion As String = My.Application.Info.Version.ToString
            If hs Is Nothing Then
                MsgBox("Unable to access HS interface")
            Else
                hsWritelog(PLUGIN_NAME, "Version " & sVersion & " Registered with Homeseer")
            End If

            sPath = gHomeseerPath & slash & "Config" & slash

            hsWritelogFile(PLUGIN_NAME, "HS4 exe Version " & sVersion & " running at " & My.Application.Info.DirectoryPath & ", HS is at " & hs.GetAppPath())
            hsWritelogFile(PLUGIN_NAME, "HS4 dll Version " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

            'restore branelorMQTT.ini if it appears invalid
            bInit = False
            ' sError holds the path of the .path file that records the backup root between runs.
            sError = sPath & PLUGIN_NAME & ".path"
            If File.Exists(sPath & MQTT_INI_FILE) Then
                sConfig = My.Computer.FileSystem.ReadAllText(sPath & MQTT_INI_FILE)
                ' An invalid file is deleted so File.Copy or ExtractToFile below can recreate it;
                ' both throw if the target already exists.
                If sConfig.Contains("Version=") = False Then
                    File.Delete(sPath & MQTT_INI_FILE)
                    bInit = True
                End If
            Else
                bInit = True
            End If
            If bInit Then
                If File.Exists(sPath & MQTT_INI_FILE & ".bak") Then
                    sConfig = My.Computer.FileSystem.ReadAllText(sPath & MQTT_INI_FILE & ".bak")
                    If sConfig.Contains("Version=") Then
                        File.Copy(sPath & MQTT_INI_FILE & ".bak", sPath & MQTT_INI_FILE)
                        hsWritelog(PLUGIN_NAME, MQTT_INI_FILE & " does not appear valid (no version key), copy from backup branelorMQTT.ini.bck")
                    Else
                        Dim bCopied As Boolean = False
                        ' Last resort is the backup root saved by the previous run. A missing or
                        ' empty .path file ends recovery, and the GetINISetting defaults below
                        ' then apply.
                        If File.Exists(sError) Then
                            Dim sLast As String = My.Computer.FileSystem.ReadAllText(sError)
                            If sLast <> "" Then
                                Dim asDirectory As String() = Directory.GetDirectories(sLast)
                                ' The 1900 start date means any real folder is newer; the newest
                                ' creation time among folders holding a Config.zip wins.
                                Dim dtLast As Date = #1/1/1900#
                                Dim sDirectory As String = ""
                                For Each s As String In asDirectory
                                    ' Only dated folders hold a Config.zip; the staging folder "temp" is newer than each.
                                    If File.Exists(s & slash & "Config.zip") Then
                                        Dim fi As DirectoryInfo = New DirectoryInfo(s)
                                        Dim dt As DateTime = fi.CreationTime
                                        If dt > dtLast Then
                                            dtLast = dt
                                            sDirectory = s
                                        End If
                                    End If
                                Next
                                'now we have directory with the latest backup
                                If sDirectory <> "" Then
                                    Dim sZip = sDirectory & slash & "Config.zip"
                                    If System.IO.File.Exists(sZip) Then
                                        Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(sZip)
                                            For Each entry As System.IO.Compression.ZipArchiveEntry In zip.Entries
                                                ' FullName includes any folder path inside the
                                                ' archive and the comparison is case-sensitive, so
                                                ' only a root entry with exactly the INI name is
                                                ' extracted; if none matches nothing is restored.
                                                If entry.FullName = MQTT_INI_FILE Then
                                                    entry.ExtractToFile(sPath & MQTT_INI_FILE)
                                                    hsWritelog(PLUGIN_NAME, MQTT_INI_FILE & " does not appear valid (no version key), copy it from backup " & sZip)
                                                    bCopied = True
                                                    Exit For
                                                End If
                                            Next
                                        End Using
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Every setting below has double quotes stripped before use, so quoted and unquoted
            ' values read the same. Flags are true only for the exact text "1"; the
            ' temperature-scale flag comes from HomeSeer's settings.ini and is true for anything
            ' except "False".
            gGlobalTempScaleF = CBool(If(hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini") <> "False", True, False))
            gHistoryPath = hs.GetINISetting("General", "HistoryPath", gDataPath, MQTT_INI_FILE).Replace(Chr(34), "")
            gDebugLog = CBool(If(hs.GetINISetting("General", "DebugLog", "0", MQTT_INI_FILE).Replace(Chr(34), "") = "1", True, False))
            gDisableNewDevices = CBool(If(hs.GetINISetting("General", "DisableNewDevices", "0", MQTT_INI_FILE).Replace(Chr(34), "") = "1", True, False))
            gBackupDatabase = hs.GetINISetting("General", "BackupDatabase", "", MQTT_INI_FILE).Replace(Chr(34), "")
            ' Drops one trailing separator so the root stored in the .path file ends with a folder
            ' name.
            If gBackupDatabase <> "" AndAlso gBackupDatabase.EndsWith(slash) Then gBackupDatabase = gBackupDatabase.Substring(0, gBackupDatabase.Length - 1)

            gBackupExtra = hs.GetINISetting("General", "BackupExtra", "", MQTT_INI_FILE).Replace(Chr(34), "")
            sSetting = hs.GetINISetting("General", "BackupModulo", "1", MQTT_INI_FILE).Replace(Chr(34), "")
            ' Non-numeric text falls back to 1; numeric text too large for Integer makes CInt
            ' throw, and the handler returns that as the error text.
            If IsNumeric(sSetting) Then
                gBackupModulo = CInt(sSetting)
            Else
                gBackupModulo = 1
            End If

            ' The texts "0" and "1" are treated as no backup folder and cleared, which also
            ' deletes the .path file below.
            If gBackupDatabase = "0" OrElse gBackupDatabase = "1" Then gBackupDatabase = ""
            sSetting = hs.GetINISetting("General", "AllocatedBackupSize", "", MQTT_INI_FILE).Replace(Chr(34), "")
            If IsNumeric(sSetting) Then
                gAllocatedBackupSize = CLng(sSetting)
            Else
                ' -1 marks the allocated size as not set; BackupDuration below uses the same
                ' convention.
                gAllocatedBackupSize = -1
            End If
            sSetting = hs.GetINISetting("General", "BackupDuration", "", MQTT_INI_FILE).Replace(Chr(34), "")
            If IsNumeric(sSetting) Then
                gBackupDuration = CInt(sSetting)
            Else
                gBackupDuration = -1
            End If
            If gBackupDatabase <> "" Then
                ' Runs after recovery, so when the INI was just restored the root written here
                ' comes from the restored file.
                My.Computer.FileSystem.WriteAllText(sError, gBackupDatabase, False)
            ElseIf File.Exists(sError) Then
                File.Delete(sError)
            End If
            InitialInit = ""
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "InitialInit", ex)
            InitialInit = "Initial Init " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Synchronous start-up. It resets flags, runs InitialInit, and only when that returns empty
    ''' allocates the topic dictionaries, reads the database settings, loads the topic table, sets
    ''' up poll timers and settings, then queues BackgroundInitialization on the thread pool and
    ''' returns without waiting. An exception is logged and leaves gInitializationComplete as it
    ''' was; in this module it is BackgroundInitialization that sets it.
    ''' </summary>
    Public Sub InitHW()
        Dim sError As String, iSeconds As Integer
        Try
            gBackupUnderway = False
            gTraceFileOpened = False
            ' InitialInit must run before any setting is read: it may restore the INI file, and it
            ' sets gDebugLog, which decides whether the debug traces below are written.
            sError = InitialInit()
            gThisComputer = GetThisComputerName()
            hsWritelogFile(PLUGIN_NAME, "HS4 InitHW ComputerName= " & gThisComputer)

            If sError = "" Then
                MakePublishAllMQTT()

                CloudTopicList = New List(Of String) From {"URL", "Hydrawise", "YoLink", "Sense", "EcoNet", "Hubspace", "Switchbot", "TankUtility", "Abode", "Orbit", "Solcast", "NuHeat", "Nexia"}
                ' Receive keys compare case-insensitively under the current culture, so topics
                ' that differ only in case share one entry; the other dictionaries use default
                ' comparers.
                MQTTReceiveDictionary = New Generic.Dictionary(Of String, MqttReport)(StringComparer.CurrentCultureIgnoreCase)
                MQTTReceiveRefDictionary = New Generic.Dictionary(Of Integer, String())()
                MQTTSendTopicList = New List(Of String)

                MQTTSendDictionary = New Generic.Dictionary(Of Integer, MqttReport)
                ParentDictionary = New Generic.Dictionary(Of String, Integer)
                gWildcardTopicList = New Generic.Dictionary(Of String, Integer)
                AccumResetList = New List(Of String)
                gLastTimeReceived = Now

                ' The publish prefix is host name, plugin name and a trailing "/", so host pc1
                ' gives "pc1/" & PLUGIN_NAME & "/".
                PUBLISH_NAME = gThisComputer & "/" & PLUGIN_NAME & "/"
                hsWritelogFile("branelorMQTT Debug", "InitHW Database Ready")
                MQTTReceiveDictionary.Clear()
                MQTTSendDictionary.Clear()
                InfluxFieldNameDictionary.Clear()
                gInfluxIP = hs.GetINISetting("General", "InfluxIP", "", MQTT_INI_FILE).Replace(Chr(34), "")
                ' CInt then CStr normalises the format to plain digits; non-numeric text makes
                ' CInt throw and ends InitHW through its handler, as do the two date-format reads
                ' below.
                gInfluxFieldFormat = CStr(CInt(hs.GetINISetting("General", "InfluxFieldFormat", "0", MQTT_INI_FILE).Replace(Chr(34), "")))
                ' The token is stored in the dotted-number form made by CryptVBS and is decoded
                ' with the key passed here; the same key must be used when it is saved.
                gInfluxToken = DeCryptVBS(hs.GetINISetting("General", "InfluxToken", "", MQTT_INI_FILE).Replace(Chr(34), ""), "MQTT")
                gInfluxFields = hs.GetINISetting("General", "InfluxFields", "", MQTT_INI_FILE).Replace(Chr(34), "")
                gInfluxBucket = hs.GetINISetting("General", "InfluxBucket", "MQTT", MQTT_INI_FILE).Replace(Chr(34), "")
                gInfluxOrg = hs.GetINISetting("General", "InfluxOrg", "", MQTT_INI_FILE).Replace(Chr(34), "")
                gInfluxTable = hs.GetINISetting("General", "InfluxTable", PLUGIN_NAME, MQTT_INI_FILE).Replace(Chr(34), "")

                Dim ExternalDatabase As String
                ExternalDatabase = hs.GetINISetting("General", "ExternalDatabase", "0", MQTT_INI_FILE).Replace(Chr(34), "")
                gInfluxDateFormat = CInt(hs.GetINISetting("General", "InfluxDateFormat", "0", MQTT_INI_FILE).Replace(Chr(34), ""))
                gSQLDateFormat = CInt(hs.GetINISetting("General", "SQLDateFormat", "0", MQTT_INI_FILE).Replace(Chr(34), ""))
                If IsNumeric(ExternalDatabase) Then gExternalDatabase = CInt(ExternalDatabase)
                ' The first time-series option is promoted to the second one when an organisation
                ' is configured.
                If gExternalDatabase = ExternalDatabaseOption.InfluxDB And gInfluxOrg <> "" Then gExternalDatabase = ExternalDatabaseOption.InfluxDB2
                Database.CreateDatabaseEnvironment()

                ExternalDatabase = hs.GetINISetting("General", "TopicLimit", "10000", MQTT_INI_FILE).Replace(Chr(34), "")
                If IsNumeric(ExternalDatabase) Then gTopicLimit = CInt(ExternalDatabase) Else gTopicLimit = 10000
                iSeconds = Database.TopicRecordCount
                ' iSeconds holds the record count here. Pruning aims for 75% of the limit: limit
                ' 10000 and 12000 records give CInt(12000 - 7500) = 4500 to remove; anything over
                ' 1000 is reported as "all" in the log text, though the exact count is still
                ' passed to RemoveRecords.
                If iSeconds > gTopicLimit Then
                    Dim iRemove As Integer
                    iRemove = CInt(iSeconds - gTopicLimit * 0.75)
                    Dim sRemove As String
                    If iRemove > 1000 Then sRemove = "all" Else sRemove = iRemove.ToString
                    hsWritelog(PLUGIN_NAME, "MQTT Association Table now at " & MQTTReceiveDictionary.Count.ToString & " records.  Warning limit is " & gTopicLimit.ToString & ". Removing " & sRemove & " unassociated records.")
                    Database.RemoveRecords(iRemove)
                End If

                ' The one-time database change runs on every start while this marker setting is
                ' anything but "2".
                If hs.GetINISetting("General", "YoLinkVersion2", "0", MQTT_INI_FILE) <> "2" Then
                    Database.FixYoLink()
                End If

                SetupBLUScript()
                ' True marks the first, synchronous pass; BackgroundInitialization runs the second
                ' pass with False.
                Database.PopulateMqttReceiveDictionary(True)

                Dim sSearch As String
                Const sSearch2 As String = "shellies/shellyrgbw2"
                ' Receive-protection bracket: push a marker onto gReceiveProtected and Reset
                ' MQTTReceiveDictionaryLock, iterate, then store the marker in gReceiveProtected2,
                ' pop and Set the lock. The empty Catch around the loop means the lock is Set
                ' again even if the loop throws.
                gReceiveProtected.Push(-51)
                MQTTReceiveDictionaryLock.Reset()
                Try
                    For Each oMQTT2 In MQTTReceiveDictionary.Values
                        With oMQTT2
                            sSearch = .Source
                            ' Matches sources longer than the constant prefix, starting with it
                            ' and ending in ":input"; the length test keeps the 6-character suffix
                            ' read in range.
                            If sSearch.Length > sSearch2.Length AndAlso sSearch.StartsWith(sSearch2) AndAlso sSearch.Substring(sSearch.Length - 6, 6) = ":input" Then    'ShellyColor
                                'look for a one-click to activate any poll timers
                                If .Ref <> -1 AndAlso PollDictionary.ContainsKey(.Ref) = False Then
                                    ' The announce topic is level 0 & "/announce/" & level 1 &
                                    ' ":ip", so a source P/D/input/0:input gives P/announce/D:ip.
                                    ' The ContainsKey test keeps at most one timer per ref.
                                    Dim asPoll As String() = Split(.Source, "/")
                                    Dim sTopic As String = asPoll(0) & "/announce/" & asPoll(1) & ":ip"
                                    Dim oPoll As New PollTimer(.Source, sTopic) ' Save a reference to the timer object.
                                    oPoll.Start(1)
                                    PollDictionary.Add(.Ref, oPoll)
                                End If
                            End If
                        End With
                    Next
                Catch
                End Try
                ' gReceiveProtected2 keeps the marker of the last bracket to finish.
                gReceiveProtected2 = -51
                If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
                MQTTReceiveDictionaryLock.Set()

                hsWritelogFile("branelorMQTT Debug", "Receive Ready")

                InitSettings()
                If gMonkeySecret <> "" AndAlso gMonkeyToken <> "" Then StartVoiceMonkeyThread()
                hsWritelog("branelorMQTT Debug", "HW Init Complete")
                ' The slower work runs on a pool thread; callers can test gInitializationComplete
                ' to know when it has finished.
                ThreadPool.QueueUserWorkItem(Sub(state) BackgroundInitialization())
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "InitHW", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Second start-up stage, run on a thread-pool thread. It completes the receive dictionary,
    ''' adds parent records for source keys of the form topic:field whose topic has no record,
    ''' builds lookup tables and charts, sets gInitializationComplete, then starts the optional
    ''' integrations, most inside their own Try so one failure does not stop the rest. Near the end
    ''' it writes the running version to the INI, the key InitialInit checks next start. The outer
    ''' handler also sets gInitializationComplete, so a failure does not leave it False.
    ''' </summary>
    Public Sub BackgroundInitialization()
        Try
            Dim sSource As String, iPos As Integer, sTopic As String, sBuffer As String
            hsWritelog("branelorMQTT Debug", "Background Init Started")

            Database.PopulateMqttReceiveDictionary(False)
            sBuffer = hs.GetINISetting("General", "SubsampleSecs", "0", MQTT_INI_FILE).Replace(Chr(34), "")
            If Not IsNumeric(sBuffer) Then sBuffer = "0"
            gSubsampleSecs = CInt(sBuffer)
            gSubsampleTemplate = hs.GetINISetting("General", "SubsampleTemplate", "", MQTT_INI_FILE).Replace(Chr(34), "")
            BuildSubsampleDictionary()
            If gSignLog <> 0 Then SetupSignLogDevice()
            ' The argument is True only when enumeration is disabled and this is not the first
            ' pass; FirstPass is saved as "1" straight after, so the INI records that a pass has
            ' run.
            PopulateMqttSendDictionary(gNoEnumeration AndAlso Not gFirstPass)
            hsWritelogFile("branelorMQTT Debug", "Background Init 2")
            hs.SaveINISetting("General", "FirstPass", "1", MQTT_INI_FILE)
            Dim asParentNames As New List(Of String)
            gReceiveProtected.Push(-45)
            MQTTReceiveDictionaryLock.Reset()
            Try
                For Each kv In MQTTReceiveDictionary
                    sSource = kv.Key
                    ' For key "a/b:temp", InStr gives the 1-based colon position 4, so sTopic is
                    ' "a/b". If "a/b" has a record it is marked a parent (PluginDevice 2) and the
                    ' child takes its Express flag; otherwise the topic is collected and added
                    ' after the loop, since adding to a Dictionary while enumerating it throws.
                    iPos = InStr(sSource, ":")
                    If iPos > 0 Then
                        sTopic = sSource.Substring(0, iPos - 1)
                        Dim oMQTT As New MqttReport
                        If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            With oMQTT
                                .PluginDevice = 2
                                MQTTReceiveDictionary(sSource).Express = .Express
                            End With
                        Else
                            ' Topics that start with the constant prefix and are longer than it
                            ' get no parent record here.
                            If sTopic.Length <= "shellies".Length OrElse Not sTopic.StartsWith("shellies") Then
                                If Not asParentNames.Contains(sTopic) Then asParentNames.Add(sTopic)
                            End If
                        End If
                    End If
                    If gInfluxIP <> "" Then
                        ' With a time-series server configured, refs whose record has InfluxDB off
                        ' are dropped from InfluxFieldNameDictionary.
                        If Not kv.Value.InfluxDB Then
                            If kv.Value.Ref <> -1 Then
                                If InfluxFieldNameDictionary.ContainsKey(kv.Value.Ref) Then InfluxFieldNameDictionary.Remove(kv.Value.Ref)
                            End If
                        End If

                    End If
                Next
            Catch
            End Try
            gReceiveProtected2 = -45
            If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
            MQTTReceiveDictionaryLock.Set()

            Try
                ' Parents are added after the lock is Set again. Each gets Init defaults and
                ' PluginDevice 2 and is stored in memory and in the database; no HomeSeer device
                ' is created for it here.
                For Each sTopic In asParentNames
                    Dim oMQTT As New MqttReport
                    With oMQTT
                        .Init()
                        .Source = sTopic
                        .PluginDevice = 2
                    End With
                    MQTTReceiveDictionaryAdd(sTopic, oMQTT)
                    Database.SaveReceive(oMQTT)
                Next
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Background Error adding parent records ", ex)
            End Try
            hsWritelogFile("branelorMQTT Debug", "Background Init 4")
            BuildSegmentDictionaries()
            BuildDeviceDictionary()
            EspresenseInit()
            ' The chart list is built only when history is kept or a time-series server is set.
            If gDaysOfHistory > 0 OrElse gInfluxIP <> "" Then BuildChartList()
            hsWritelogFile("branelorMQTT Debug", "Background Init 5")
            InitMqttPlugin()
            If gSignFilePath <> "" Then SetupFolderMonitor()
            hsWritelogFile("branelorMQTT Debug", "Background Init 6")
            DeleteOldCharts()

            hsWritelogFile("branelorMQTT Debug", "Background Init 7")
            ' The flag is set before the BLE, network and cloud clients start, so other code sees
            ' initialization complete while those are still coming up.
            gInitializationComplete = True
            Console.WriteLine("Initialization Complete")

            ' Any entries already in MultiIOcommandList are passed to gLocalMe in one call.
            If MultiIOcommandList.Count > 0 Then gLocalMe.SetIOMulti(MultiIOcommandList)
            Try
                hsWritelog("branelorMQTT Debug", "Background Init Beacon Enable = " & gBeaconEnable.ToString)
                ' Values of 0 or less create nothing; 1 and 2 create BeaconCommon plus a Windows
                ' watcher, or on Linux start the MQTT-based path; 3 and above create only
                ' BeaconCommon.
                If gBeaconEnable > 0 Then
                    oBLECommon = New BeaconCommon
                    If Not gLinux Then
                        If gBeaconEnable < 3 Then
                            oBLEWatcher = New BLEWindows With {
                                .BeaconEnable = gBeaconEnable
                            }
                        End If
                    ElseIf gBeaconEnable < 3 Then
                        StartBLEMQTT()
                    End If
                End If
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Background Error starting BLE ", ex)
            End Try
            hsWritelogFile("branelorMQTT Debug", "Background Init 8")
            hsWritelog("branelorMQTT Debug", "New Sense ")
            oSense = New Sense
            Try
                InitTCP()
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Background Error TCP Init ", ex)
            End Try

            Try
                InitYoLink()
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Background Error YoLink Init ", ex)
            End Try

            Try
                ' Only slots whose disconnect flag is 0 get a new object and have InitGW1000
                ' called; a failure ends the loop for the remaining slots.
                For i As Integer = 0 To oGW1000.Length - 1
                    If gGW1000_Disconnect(i) = 0 Then
                        oGW1000(i) = New GW1000(i)
                        oGW1000(i).InitGW1000()
                    End If
                Next
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Background Error GW1000 Init ", ex)
            End Try

            ' Worker threads start only when not already running, both credentials are set and the
            ' disconnect flag is 0.
            If gSenseThreadActive = False Then
                If gSenseUsername <> "" AndAlso gSensePassword <> "" AndAlso gSenseDisconnect = 0 Then
                    oSense.StartSenseThread()
                End If
            End If
            If gTankUtilityThreadActive = False Then
                If gTankUtilityUsername <> "" AndAlso gTankUtilityPassword <> "" AndAlso gTankUtilityDisconnect = 0 Then
                    oTankUtility.StartTankUtilityThread()
                End If
            End If
            SetupCpuTimer()
            gOMGEnable = Convert.ToInt32(hs.GetINISetting("General", "OMGEnable", "0", MQTT_INI_FILE).Replace(Chr(34), ""))
            gArrOMGTopic = hs.GetINISetting("General", "OMGTopic", "", MQTT_INI_FILE).Replace(Chr(34), "").Split(CChar(";"))
            ' Split always returns at least one element, so index 0 exists even when OMGTopic is
            ' empty.
            If gArrOMGTopic(0) <> "" Then
                oOMG = New OpenMQTTGateway
                oOMG.SetupOMGConfiguration()
            End If


            sTopic = My.Application.Info.Version.ToString
            ' Writing Version marks the INI valid for InitialInit on the next start; it is skipped
            ' if anything above throws into the outer handler.
            hs.SaveINISetting("General", "Version", sTopic, MQTT_INI_FILE)

            ' Each serial device loaded in InitTCP is tested last.
            For Each oSerial As SerialDevice In SerialDictionary.Values
                oSerial.Test()
            Next

            hsWritelogFile("branelorMQTT Debug", "Background Init Done")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Background Error ", ex)
            gInitializationComplete = True
        End Try
    End Sub
    ''' <summary>
    ''' Maps only the exact lowercase text "true" to "1"; "True", empty text or Nothing give "0".
    ''' </summary>
    Public Function CheckToInteger(sCheck As String) As String
        If sCheck = "true" Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' Replaces the shared oMQTTPublishAll report with a fresh one using Init defaults, the default
    ''' topic template and Misc &amp;H1010.
    ''' </summary>
    Public Sub MakePublishAllMQTT()
        oMQTTPublishAll = New MqttReport
        With oMQTTPublishAll
            .Init()
            .Topic = gDefaultTopicTemplate
            .Misc = &H1010
        End With
    End Sub
    ''' <summary>
    ''' Loads the INI section into YoLinkList, storing an empty value when a value equals its key
    ''' and the unquoted value otherwise, and creates the client object only when the section has
    ''' entries.
    ''' </summary>
    Private Sub InitYoLink()
        Dim dict = hs.GetIniSection("YOLINK", MQTT_INI_FILE)
        If dict.Count > 0 Then
            For Each kv In dict
                Dim sValue As String = kv.Value.Replace(Chr(34), "")

                If kv.Key <> sValue Then
                    YoLinkList.Add(kv.Key, sValue)
                Else
                    YoLinkList.Add(kv.Key, "")
                End If
            Next
            oYoLink = New YoLink
        End If
    End Sub

    ''' <summary>
    ''' Loads credentials and flags into globals, then parses INI sections for TCP relays, HTTP URLs
    ''' and several device kinds into their dictionaries, and finally creates each cloud client
    ''' whose credentials are present and whose disconnect flag is 0. Entries already in a
    ''' dictionary are kept, so a second run only adds new names. Each section has its own handler,
    ''' so a bad section is logged without stopping the others.
    ''' </summary>
    Private Sub InitTCP()
        Dim sBuffer As String
        hsWritelog("branelorMQTT Debug", "Sense InitTCP ")
        gYoLinkCSName = hs.GetINISetting("General", "YoLinkCSName", "", MQTT_INI_FILE)
        gYoLinkCSID = hs.GetINISetting("General", "YoLinkCSID", "", MQTT_INI_FILE)
        gYoLinkSecKey = DeCryptVBS(hs.GetINISetting("General", "YoLinkSecKey", "", MQTT_INI_FILE), "YoLink")
        ' Only the exact text "1" turns either option on.
        If hs.GetINISetting("General", "YoLinkMultipleClients", "0", MQTT_INI_FILE) = "1" Then gYoLinkMultipleClients = 1 Else gYoLinkMultipleClients = 0
        If hs.GetINISetting("General", "YoLinkServerDisconnect", "0", MQTT_INI_FILE) = "1" Then gYoLinkDisconnect = True Else gYoLinkDisconnect = False
        gSolarResourceID = hs.GetINISetting("General", "SolarResourceId", "", MQTT_INI_FILE)
        gSolarApiKey = hs.GetINISetting("General", "SolarApiKey", "", MQTT_INI_FILE)
        gSolarMQTTIP = hs.GetINISetting("General", "SolarMQTTIP", "", MQTT_INI_FILE)
        Dim sSource = hs.GetINISetting("General", "SolarDisconnect", "0", MQTT_INI_FILE)
        If sSource = "1" Then gSolarDisconnect = 1 Else gSolarDisconnect = 0
        sSource = hs.GetINISetting("General", "SolarQuota", "30", MQTT_INI_FILE)
        If IsNumeric(sSource) Then gSolarQuota = CInt(sSource)

        Dim dict = hs.GetIniSection("TCP", MQTT_INI_FILE)
        Dim sName As String
        Dim asDevice As String()
        Dim oTCPRelay As TCPRelay
        Try
            If dict.Count > 0 Then
                For Each kv In dict
                    ' Values are ";"-separated and field 1 is the relay name, used as the
                    ' dictionary key; empty and "deleted" names are skipped.
                    asDevice = kv.Value.Split(";"c)
                    sName = asDevice(1)
                    If sName <> "" AndAlso sName <> "deleted" Then
                        If TCPRelayDictionary.ContainsKey(sName) = False Then
                            oTCPRelay = New TCPRelay
                            oTCPRelay.Update(asDevice)
                            TCPRelayDictionary.Add(sName, oTCPRelay)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init TCP Relay ", ex)
        End Try
        dict = hs.GetIniSection("HTTP", MQTT_INI_FILE)
        Dim iNum As Integer
        Try
            If dict.Count > 0 Then
                For Each kv In dict
                    ' HTTP values use "|" as separator when any "|" is present, otherwise ";".
                    ' Defaults are method HTTP_GET and auth AUTH_NONE. The first three fields
                    ' (URL, port, method) are read from the left and the rest from the right, so
                    ' field 3 takes whatever remains and may itself contain the separator.
                    sBuffer = ";"
                    If InStr(kv.Value, "|") > 0 Then sBuffer = "|"
                    asDevice = {"", "", HTTP_GET.ToString, "", AUTH_NONE.ToString, "", "", "", ""}
                    iNum = InStr(kv.Value, sBuffer)
                    If iNum > 0 Then
                        asDevice(0) = kv.Value.Substring(0, iNum - 1)
                        iNum += 1 'iNum points to start of port
                        ' InStr positions are 1-based while Substring is 0-based, hence the -1
                        ' offsets: the port is the text between the first and second separator.
                        Dim iNum2 As Integer = InStr(iNum, kv.Value, sBuffer)
                        If iNum2 > 0 Then
                            asDevice(1) = kv.Value.Substring(iNum - 1, iNum2 - iNum)
                            iNum2 += 1 'iNum2 points to start of command
                            iNum = InStr(iNum2, kv.Value, sBuffer)
                            If iNum > 0 AndAlso asDevice(0) <> "" Then
                                asDevice(2) = kv.Value.Substring(iNum2 - 1, iNum - iNum2)
                                ' sName is everything after the third separator; the remaining
                                ' fields are peeled off it from the end.
                                sName = kv.Value.Substring(iNum)
                                iNum = InStrRev(sName, sBuffer)
                                If iNum > 0 Then
                                    ' In the "|" form, right to left: field 8 (decrypted), field
                                    ' 7, field 6, then field 5 (decrypted), field 4, and field 3
                                    ' as the leading remainder.
                                    If sBuffer = "|" Then
                                        asDevice(8) = DeCryptVBS(sName.Substring(iNum), "HTTP")
                                        iNum2 = InStrRev(sName, sBuffer, iNum - 1)
                                        If iNum2 > 0 Then
                                            asDevice(7) = sName.Substring(iNum2, iNum - iNum2 - 1)
                                            iNum = InStrRev(sName, sBuffer, iNum2 - 1)
                                        End If
                                        asDevice(6) = sName.Substring(iNum, iNum2 - iNum - 1)
                                        iNum2 = InStrRev(sName, sBuffer, iNum - 1)
                                    Else
                                        ' The ";" form has seven fields: field 6 is the last, then
                                        ' field 5 (decrypted), field 4 and field 3. Example:
                                        ' "u;p;m;c;a;e;x" gives URL u, port p, method m, field 3
                                        ' c, field 4 a, field 5 decrypted e, field 6 x.
                                        asDevice(6) = sName.Substring(iNum)
                                        iNum2 = InStrRev(sName, sBuffer, iNum - 1)
                                    End If
                                    If iNum2 > 0 Then
                                        asDevice(5) = DeCryptVBS(sName.Substring(iNum2, iNum - iNum2 - 1), "HTTP")
                                        iNum = InStrRev(sName, sBuffer, iNum2 - 1)
                                        If iNum > 0 Then
                                            asDevice(4) = sName.Substring(iNum, iNum2 - iNum - 1)
                                            asDevice(3) = sName.Substring(0, iNum - 1)
                                        Else
                                            asDevice(3) = sName.Substring(0, iNum2 - 1)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Converts a ";" entry to the "|" form in place, re-encrypting fields 5
                        ' and 8; the example above is saved as u|p|m|c|a|(encrypted e)|x|| because
                        ' CryptVBS of empty text is empty.
                        If sBuffer = ";" Then hs.SaveINISetting("HTTP", kv.Key, asDevice(0) & "|" & asDevice(1) & "|" & asDevice(2) & "|" & asDevice(3) & "|" & asDevice(4) & "|" & CryptVBS(asDevice(5), "HTTP") & "|" & asDevice(6) & "|" & asDevice(7) & "|" & CryptVBS(asDevice(8), "HTTP"), MQTT_INI_FILE)
                        ' Only keys not yet loaded and with a URL are added. The parent topic is
                        ' "URL/" plus the URL after its "//", with ":" turned into "-": a URL of
                        ' scheme, "//", h:8080/x becomes "h:8080/x" and then "URL/h-8080/x".
                        If Not HttpURLDictionary.ContainsKey(kv.Key) AndAlso asDevice(0) <> "" Then
                            Dim oHttpURL As New HttpURL
                            oHttpURL.Update({kv.Key, asDevice(0), asDevice(1), asDevice(2), asDevice(3), asDevice(4), asDevice(5), asDevice(6), asDevice(7), asDevice(8)})
                            HttpURLDictionary.Add(kv.Key, oHttpURL)
                            sName = asDevice(0)
                            iNum = InStr(sName, "//")
                            If iNum > 0 Then sName = sName.Substring(iNum + 1)
                            Dim sHTTP = "URL/" & sName.Replace(":", "-")
                            ' HTTP_WS entries get no topics and no polling here.
                            If oHttpURL.HttpProtocol <> HTTP_WS Then
                                If ParentDictionary.ContainsKey(sHTTP) = False Then SetupHttpTopics(sName, oHttpURL.HttpProtocol)
                                Dim sControl As String = sHTTP & ":Control"
                                Dim oMQTT As New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(sControl, oMQTT) Then
                                    Dim iRef As Integer = oMQTT.Ref
                                    ' The Control feature's MinDispValue holds the polling state:
                                    ' Int32.MinValue leaves polling stopped, Int32.MaxValue starts
                                    ' it, and any other value is first overwritten with
                                    ' Int32.MaxValue, so a feature with no stored state starts
                                    ' polling.
                                    Dim iPoll As Integer = hs.GetPropertyByRef(iRef, EProperty.MinDispValue)
                                    If iPoll = Int32.MinValue Then
                                        oHttpURL.StopPolling()
                                    ElseIf iPoll = Int32.MaxValue Then
                                        oHttpURL.StartPolling()
                                    Else
                                        hs.UpdatePropertyByRef(iRef, EProperty.MinDispValue, CDbl(Int32.MaxValue))
                                        oHttpURL.StartPolling()
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init TCP HTTP", ex)
        End Try
        Try
            dict = hs.GetIniSection("DAIKIN", MQTT_INI_FILE)
            If dict.Count > 0 Then
                For Each kv In dict
                    sName = kv.Key
                    Dim userid As String = ""
                    Dim pwd As String = ""
                    Dim devs As String() = kv.Value.Split(";"c)
                    ' User id and password are read only when the value has exactly three ";"
                    ' fields; field 0 "1" selects type 1, anything else type 0.
                    If devs.Length = 3 Then
                        userid = devs(1)
                        pwd = devs(2)
                    End If
                    Dim iType As Integer
                    iType = 0
                    If devs(0) = "1" Then iType = 1
                    If Not DaikinDictionary.ContainsKey(sName) AndAlso sName <> "" Then
                        DaikinDictionary.Add(sName, New Daikin(sName, iType, userid, pwd))
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init Daikin ", ex)
        End Try

        sBuffer = hs.GetINISetting("General", "VenstarIP", "", MQTT_INI_FILE).Replace(Chr(34), "")
        If sBuffer <> "" Then
            oVenstar = New Venstar
        End If
        sBuffer = hs.GetINISetting("General", "AirTouchPollRate", "0", MQTT_INI_FILE).Replace(Chr(34), "")
        If IsNumeric(sBuffer) Then gAirTouchPollRate = CInt(sBuffer) Else gAirTouchPollRate = 0
        sBuffer = hs.GetINISetting("General", "AirTouchIP", "", MQTT_INI_FILE).Replace(Chr(34), "")
        If sBuffer <> "" Then
            Dim asAirTouchSplit = sBuffer.Split(CChar(";"))
            ' One object per ";"-separated address; an empty setting sets the array to Nothing
            ' rather than an empty array.
            ReDim oAirTouch(asAirTouchSplit.Length - 1)
            For i As Integer = 0 To asAirTouchSplit.Length - 1
                oAirTouch(i) = New AirTouch(asAirTouchSplit(i))
            Next
        Else
            oAirTouch = Nothing
        End If
        sBuffer = hs.GetINISetting("General", "MideaPollRate", "0", MQTT_INI_FILE).Replace(Chr(34), "")
        If IsNumeric(sBuffer) Then gMideaPollRate = CInt(sBuffer) Else gMideaPollRate = 0
        sBuffer = hs.GetINISetting("General", "MideaAccount", "", MQTT_INI_FILE).Replace(Chr(34), "")
        gMideaAccount = sBuffer
        sBuffer = hs.GetINISetting("General", "MideaFolder", "", MQTT_INI_FILE).Replace(Chr(34), "")
        If sBuffer <> "" Then
            ' A trailing separator is added so a file name can be appended directly.
            If Not sBuffer.EndsWith(slash) Then sBuffer = sBuffer & slash
        End If
        gMideaFolder = sBuffer
        sBuffer = hs.GetINISetting("General", "MideaIP", "", MQTT_INI_FILE).Replace(Chr(34), "")
        gMideaIP = sBuffer
        sBuffer = hs.GetINISetting("General", "MideaPassword", "", MQTT_INI_FILE).Replace(Chr(34), "")
        gMideaPassword = DeCryptVBS(sBuffer, "MQTT")
        If gMideaPollRate <> 0 AndAlso gMideaPassword <> "" AndAlso gMideaAccount <> "" Then oMidea = New Midea
        sBuffer = hs.GetINISetting("General", "ExtraProcess", "", MQTT_INI_FILE)
        gArrExtraProcess = sBuffer.Split(CChar(";"))
        ' Split always yields at least one element. When the last one is non-empty the array is
        ' grown by one so it ends with a Nothing slot: "a;b" becomes {a, b, Nothing}, while "a;b;"
        ' already ends with an empty string.
        If gArrExtraProcess(gArrExtraProcess.Length - 1) <> "" Then
            Dim asNew(gArrExtraProcess.Length) As String
            Array.Copy(gArrExtraProcess, asNew, gArrExtraProcess.Length)
            gArrExtraProcess = asNew
        End If

        Try
            dict = hs.GetIniSection("EPSON", MQTT_INI_FILE)
            If dict.Count > 0 Then
                For Each kv In dict
                    sName = kv.Key
                    Dim sValue As String = kv.Value.Replace(Chr(34), "")
                    Dim devs = {"", "0"}
                    If sValue <> "" Then devs = sValue.Split(CChar(";"))
                    ' A value with fewer than two fields is padded so field 1 defaults to "0";
                    ' ReDim Preserve keeps field 0.
                    If devs.Length < 2 Then
                        ReDim Preserve devs(1)
                        devs(1) = "0"
                    End If
                    If Not EpsonDictionary.ContainsKey(sName) AndAlso sName <> "" Then
                        EpsonDictionary.Add(sName, New Epson(sName, devs(0), CInt(devs(1))))
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init AirTouch ", ex)
        End Try

        Try
            dict = hs.GetIniSection("SERIAL", MQTT_INI_FILE)
            If dict.Count > 0 Then
                For Each kv In dict
                    sName = kv.Key
                    Dim devs = kv.Value.Split(";"c)
                    ' Serial entries are keyed by port (field 1), not by the INI key; empty or
                    ' "deleted" ports are skipped, and field 7, when present, is stored encrypted
                    ' and decrypted before Update.
                    Dim sPort As String = devs(1)
                    If sPort <> "" AndAlso sPort <> "deleted" Then
                        If Not SerialDictionary.ContainsKey(sPort) Then
                            Dim oSerial As New SerialDevice
                            If devs.Length > 7 AndAlso devs(7) <> "" Then devs(7) = DeCryptVBS(devs(7), "SERIAL")
                            oSerial.Update(devs)
                            SerialDictionary.Add(oSerial.Port, oSerial)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init Serial ", ex)
        End Try

        Try
            dict = hs.GetIniSection("WLED", MQTT_INI_FILE)
            Dim asWLED As String(), oWLED As WLED
            ' Unlike the other dictionaries here, this address map is cleared and rebuilt on every
            ' run.
            WLEDIPDictionary.Clear()
            For Each kv In dict
                asWLED = kv.Value.Split(CChar(";"))
                If asWLED.Length >= 2 Then
                    WLEDIPDictionary.Add(kv.Key, asWLED(1))
                    If asWLED(1) <> "" Then
                        If ParentDictionary.ContainsKey(kv.Key) Then
                            'up to this point only the color WLED devices were added.  This will make sure the parent device exists even when others in the strip do not.
                            oWLED = New WLED(kv.Key, 0)
                            oWLED.HandlePlaylist(kv.Key)
                            oWLED.GetEffects(asWLED(1), asWLED(0))
                            oWLED.GetPalette(asWLED(1), asWLED(0))
                            oWLED.HandleScrollingText(kv.Key)
                            ' When field 0 is a number n, scrolling text is also set up for the
                            ' child topics key/1 to key/n.
                            If IsNumeric(asWLED(0)) Then
                                Dim iI As Integer = CInt(asWLED(0))
                                For i = 1 To iI
                                    oWLED.HandleScrollingText(kv.Key & "/" & i.ToString)
                                Next
                            End If
                            oWLED = Nothing
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init WLED ", ex)
        End Try

        ' Each remaining client is created only when its enabling settings hold; the last two are
        ' created unconditionally.
        If gPowerViewInterval > 0 AndAlso gPowerViewIP <> "" Then oPowerView = New PowerView
        If gAPSCommandInterval > 0 AndAlso gAPSCommandPath <> "" Then oCommand = New CommandTerminal
        If gTankUtilityDisconnect = 0 AndAlso gTankUtilityPassword <> "" AndAlso gTankUtilityUsername <> "" Then oTankUtility = New TankUtility

        If gEcoNetDisconnect = 0 AndAlso gEcoNetPassword <> "" AndAlso gEcoNetUsername <> "" Then oEcoNet = New EcoNet
        If gHubspaceDisconnect = 0 AndAlso gHubspacePassword <> "" AndAlso gHubspaceUsername <> "" AndAlso gHubspacePollrate > 0 Then
            oHubspace = New Hubspace("")
        End If
        If gCarrierUsername <> "" AndAlso gCarrierPassword <> "" AndAlso gCarrierDisconnect = 0 AndAlso gCarrierPollrate > 0 AndAlso gCarrierPythonPath <> "" AndAlso gCarrierScriptPath <> "" Then
            oCarrier = New Carrier("")
        End If
        If gOmnilogicUsername <> "" AndAlso gOmnilogicPassword <> "" AndAlso gOmnilogicDisconnect = 0 AndAlso gOmnilogicPollrate > 0 AndAlso gOmnilogicPythonPath <> "" AndAlso gOmnilogicScriptPath <> "" Then
            oOmnilogic = New Omnilogic("")
        End If

        SetAbodeConnectionStatus()
        If gOrbitDisconnect = 0 AndAlso gOrbitPassword <> "" AndAlso gOrbitUsername <> "" Then
            oOrbit = New Orbit
        End If
        ' The per-account array matches the username array in length, so slots with an empty
        ' username or password, or every slot while disconnected, stay Nothing.
        ReDim oArrHydrawise(gArrHydrawiseUsername.Length - 1)
        For i As Integer = 0 To gArrHydrawiseUsername.Length - 1
            If gHydrawiseDisconnect = 0 Then
                If gArrHydrawiseUsername(i) <> "" AndAlso gArrHydrawisePassword(i) <> "" Then
                    oArrHydrawise(i) = New Hydrawise(gArrHydrawiseUsername(i), gArrHydrawisePassword(i))
                End If
            End If
        Next
        If gSwitchbotDisconnect = 0 AndAlso gSwitchbotToken <> "" AndAlso gSwitchbotSecret <> "" AndAlso gSwitchbotPollrate > 0 Then
            oSwitchbot = New Switchbot
        End If
        If gSolarDisconnect = 0 AndAlso ((gSolarResourceID <> "" AndAlso gSolarApiKey <> "") OrElse gSolarMQTTIP <> "") Then
            oSolar = New Solar
        End If
        oNuHeat = New NuHeat
        oNexia = New Nexia
    End Sub
    ''' <summary>
    ''' Sets up the client object and the connection feature together: with credentials and
    ''' disconnect 0 it shuts down any existing instance, creates a new one, stamps the heartbeat
    ''' time and writes 0; otherwise it writes 1. The feature is updated only when the constant
    ''' connection topic has a record, since iRef is -1 otherwise.
    ''' </summary>
    Public Sub SetAbodeConnectionStatus()
        Dim oMQTTAbode As New MqttReport, iRef As Integer
        If MQTTReceiveDictionary.TryGetValue("Abode/Panel:Connection", oMQTTAbode) Then iRef = oMQTTAbode.Ref Else iRef = -1
        Dim dValue As Double
        If gAbodeDisconnect = 0 AndAlso gAbodePassword <> "" AndAlso gAbodeUsername <> "" Then
            If oAbode IsNot Nothing Then
                oAbode.Shutdown()
                oAbode = Nothing
            End If
            oAbode = New Abode
            gAbodeHeartbeatDate = Now
            dValue = 0
        Else
            dValue = 1
        End If
        If iRef <> -1 Then hs.UpdateFeatureValueByRef(iRef, dValue)
    End Sub
    ''' <summary>
    ''' Merges discovery responses into the saved address and model lists and assigns both to the
    ''' client object. A response is used only when it contains the brand text (case-insensitive)
    ''' and a Location header with "//"; the address is the text between "//" and the next "/",
    ''' minus any ":port", so "//A:80/" gives A. New addresses are appended and known ones keep
    ''' their position.
    ''' </summary>
    Public Sub UpdateVenstarIP(responses As List(Of String))
        Dim sSearch As String, iStart As Integer
        sSearch = hs.GetINISetting("General", "VenstarIP", "", MQTT_INI_FILE)
        Dim asOldValue As String()
        Dim asOldInfo As String() = Nothing
        If sSearch <> "" Then
            ' Saved addresses may be separated by ";" or ","; both become one list.
            asOldValue = sSearch.Replace(";", ",").Split(CChar(","))
        Else
            asOldValue = Nothing
        End If
        sSearch = hs.GetINISetting("General", "VenstarModel", "", MQTT_INI_FILE)
        If sSearch <> "" Then
            asOldInfo = sSearch.Split(CChar(","))
        Else
            asOldInfo = Nothing
        End If
        For Each sResponse As String In responses
            Dim sName As String = "", sModel As String = "", sType As String = ""
            If InStr(sResponse, "venstar", CompareMethod.Text) > 0 Then
                iStart = InStr(sResponse, "Location", CompareMethod.Text)
                If iStart > 0 Then
                    Dim iEnd As Integer = InStr(iStart + 8, sResponse, "//")
                    If iEnd > 0 Then
                        iStart = InStr(iEnd + 2, sResponse, "/")
                        If iStart > 0 Then
                            Dim sIP As String = sResponse.Substring(iEnd + 1, iStart - iEnd - 2)
                            Dim asIP As String() = sIP.Split(CChar(":"))
                            sIP = asIP(0)
                            If asOldValue Is Nothing Then
                                ReDim asOldValue(0)
                                asOldValue(0) = sIP
                            Else
                                Dim bFound As Boolean = False
                                For i As Integer = 0 To asOldValue.Length - 1
                                    If asOldValue(i) = sIP Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next
                                If Not bFound Then ReDim Preserve asOldValue(asOldValue.Length) : asOldValue(asOldValue.Length - 1) = sIP
                            End If
                            ' After the address, the USN, name and type fields are read in order,
                            ' each only if the previous one was found: the text between "USN:" and
                            ' the next ":", between "name:" and the next ":" with "%20" turned
                            ' into spaces, and the single character after "type:". The search
                            ' starts from the address position, so these must follow Location in
                            ' the response.
                            iStart = InStr(iStart, sResponse, "USN:")
                            If iStart > 0 Then
                                iEnd = InStr(iStart + "USN:".Length, sResponse, ":")
                                If iEnd > 0 Then
                                    sName = sResponse.Substring(iStart + 3, iEnd - iStart - 4)
                                    iStart = InStr(iEnd, sResponse, "name:")
                                    If iStart > 0 Then
                                        iEnd = InStr(iStart + 5, sResponse, ":")
                                        If iEnd > 0 Then
                                            sModel = sResponse.Substring(iStart + 4, iEnd - iStart - 5).Replace("%20", " ")
                                            iStart = InStr(iEnd, sResponse, "type:")
                                            If iStart > 0 Then
                                                sType = sResponse.Substring(iStart + 4, 1)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            iStart = asOldValue.Length - 1
                            ReDim Preserve asOldInfo(iStart)
                            ' Info is index-aligned with the address list: it is grown to the
                            ' list's length and this address's slot gets "name;model;type".
                            asOldInfo(Array.IndexOf(asOldValue, sIP)) = sName & ";" & sModel & ";" & sType
                        End If
                    End If
                End If
            End If
        Next

        ' With no saved or discovered address the client is released; otherwise it is created if
        ' needed and its lists replaced.
        If asOldValue IsNot Nothing Then
            If oVenstar Is Nothing Then oVenstar = New Venstar
            oVenstar.IP = asOldValue
            oVenstar.Info = asOldInfo
        Else
            oVenstar = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Deletes chart images older than seven days by creation time and sets gChartModulo one past
    ''' the highest chart number, counting files deleted in this pass. The extension is jpg when
    ''' gChartFileType is 1, else png. A name like plot12.png leaves "12." after both replacements,
    ''' which parses as 12 where "." is the decimal separator; unparsable names count as 0. Example:
    ''' plot12.png and plot7.png give gChartModulo 13.
    ''' </summary>
    Public Sub DeleteOldCharts()
        Dim t As String
        If gChartFileType = 1 Then t = "jpg" Else t = "png"
        Dim oDirectory As DirectoryInfo = New DirectoryInfo(gHomeseerPath & slash & "html" & slash & PLUGIN_NAME)
        Dim CutoffDate As Date = DateAdd(DateInterval.Day, -7, Now)
        Dim asDelete As New List(Of String)
        Dim aryFiles() As FileInfo = oDirectory.GetFiles("plot*." & t)
        Dim fi As FileInfo, iMax As Double = 0

        For Each fi In aryFiles
            Dim n As Double
            If Not Double.TryParse(fi.Name.Replace("plot", "").Replace(t, ""), n) Then n = 0
            If n > iMax Then iMax = n
            If fi.CreationTime < CutoffDate Then asDelete.Add(fi.FullName)
        Next
        For Each sFile As String In asDelete
            File.Delete(sFile)
        Next
        gChartModulo = CInt(iMax) + 1
    End Sub
    ''' <summary>
    ''' Publishes discovery for every accepted send record, one full pass per client slot, and
    ''' retries once a second until every slot has been seen non-null. It does not return before
    ''' that; with no client slots it returns at once.
    ''' </summary>
    Public Sub AnnounceDiscovery()
        Dim pub = New Boolean(oMQTTClient.Length - 1) {}
        Dim bDone As Boolean
        For j As Integer = 0 To pub.Length - 1
            pub(j) = False
        Next
        Dim sMQTT As New HomeAssistantDiscovery

        Do
            For j As Integer = 0 To pub.Length - 1
                If pub(j) = False AndAlso oMQTTClient(j) IsNot Nothing Then
                    gSendProtected.Push(-3)
                    'set this like we are registering a device so no new devices will be (re)created until re-enumerated
                    MQTTSendDictionaryLock.Reset()
                    ' The empty Catch lets the lock be Set again even if a publish throws, and the
                    ' slot still counts as done.
                    Try
                        For Each kv In MQTTSendDictionary.Values
                            If kv.Accept Then sMQTT.PublishDiscovery(kv)
                        Next
                    Catch
                    End Try
                    If gSendProtected.Count > 0 Then gSendProtected.Pop()
                    'clear register protection 
                    MQTTSendDictionaryLock.Set()
                    pub(j) = True
                End If
            Next
            bDone = True
            For j As Integer = 0 To pub.Length - 1
                If pub(j) = False Then
                    bDone = False
                    Exit For
                End If
            Next

            If bDone Then Exit Do
            Thread.Sleep(1000)
        Loop
    End Sub
    ''' <summary>
    ''' Links the sign log to the gSignLog-th sign (1-based, in FindSignTopic order), clamping
    ''' gSignLog to the number of signs: three signs and gSignLog 5 give row 2 and gSignLog 3. A
    ''' value of 0 or less gives a negative row and does nothing.
    ''' </summary>
    Public Sub SetupSignLogDevice()
        Dim asSignTopic As String() = FindSignTopic()
        If asSignTopic IsNot Nothing Then
            Dim iRow As Integer = gSignLog - 1
            If iRow >= asSignTopic.Length Then
                iRow = asSignTopic.Length - 1
                gSignLog = iRow + 1
            End If
            If iRow >= 0 Then
                Dim sTopic As String = asSignTopic(iRow) & "/TEXT8"
                Dim oMqtt As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sTopic, oMqtt) Then
                    Dim bSave As Boolean = False
                    Dim iRef As Integer = oMqtt.Ref
                    ' With no device yet, AddAssociatedDevice creates one and the record is marked
                    ' Accept and Sign.
                    If iRef = -1 Then
                        If oMqtt.Accept = False Then oMqtt.Accept = True
                        iRef = AddAssociatedDevice(oMqtt, sTopic)
                        bSave = True
                        oMqtt.Ref = iRef
                        oMqtt.StatusType = StatusTypes.Sign
                    Else
                        If hs.DoesRefExist(iRef) = False Then
                            iRef = UseNextVirtualDevice(sTopic, sTopic, "Sign", -1, False)
                            oMqtt.Ref = iRef
                            AddToMQTTRefDictionary(iRef, sTopic)
                            bSave = True
                        End If
                    End If
                    gSignLogRef = iRef
                    ' The comparison ignores case, so a stored topic that differs only in case is
                    ' kept; the record is saved only if something changed.
                    If oMqtt.Topic = "" OrElse oMqtt.Topic.ToLower <> (asSignTopic(iRow) & "/cmnd/TEXT8").ToLower Then
                        bSave = True
                        oMqtt.Topic = asSignTopic(iRow) & "/cmnd/TEXT8"
                    End If
                    If bSave Then Database.SaveReceive(oMqtt)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns {height, width} for the gSignFile-th key ending in "/INFO4:SignHeight" in dictionary
    ''' enumeration order, read from that key's payload and the matching "/INFO4:SignWidth" key. It
    ''' returns Nothing when gSignFile is 0 or larger than the number of signs, or when the width
    ''' record is missing. Later height keys are not matched again because the counter has gone
    ''' negative.
    ''' </summary>
    Public Function FindSignSize() As Integer()
        Dim sHeightTail As String = "/INFO4:SignHeight"
        Dim sWidthTail As String = "/INFO4:SignWidth"
        Dim iSignFile As Integer = gSignFile
        Dim iHeightSignLength As Integer = sHeightTail.Length
        Dim iReturn() As Integer = Nothing
        gReceiveProtected.Push(-47)

        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each sKey In MQTTReceiveDictionary.Keys
                If sKey.Length > iHeightSignLength Then
                    If sKey.Substring(sKey.Length - iHeightSignLength) = sHeightTail Then
                        iSignFile -= 1
                        If iSignFile = 0 Then
                            'we have the key that ends with "/INFO4:SignHeight"
                            'form the key for width
                            Dim sWidthKey As String = sKey.Substring(0, sKey.Length - iHeightSignLength) & sWidthTail
                            'look for a MQTT report with this key
                            Dim oMQTT As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sWidthKey, oMQTT) Then
                                'returns the sign height and width
                                ReDim iReturn(1)
                                ' CInt throws on non-numeric payload text; the empty Catch then
                                ' ends the search with whatever was set so far.
                                iReturn(0) = CInt(MQTTReceiveDictionary(sKey).Payload)
                                iReturn(1) = CInt(oMQTT.Payload)
                            End If
                        End If
                    End If
                End If
            Next
        Catch : End Try
        gReceiveProtected2 = -47
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()

        FindSignSize = iReturn
    End Function
    ''' <summary>
    ''' Returns the prefix of every key ending in "/INFO4:SignHeight", so "sign1/INFO4:SignHeight"
    ''' gives "sign1", or Nothing when there is none. If enumeration throws, such as when the
    ''' dictionary is changed during the loop, the scan restarts from empty up to ten times, one
    ''' second apart, with the lock held Reset throughout.
    ''' </summary>
    Public Function FindSignTopic() As String()
        Dim sHeightTail As String = "/INFO4:SignHeight"
        Dim iHeightSignLength As Integer = sHeightTail.Length
        Dim asReturn() As String = Nothing
        Dim iReturn As Integer
        Dim iTry As Integer = 0
        gReceiveProtected.Push(-48)

        MQTTReceiveDictionaryLock.Reset()
        Do While iTry < 10
            Try
                iReturn = 0
                asReturn = Nothing
                For Each sKey In MQTTReceiveDictionary.Keys
                    If sKey.Length > iHeightSignLength Then
                        If sKey.Substring(sKey.Length - iHeightSignLength) = sHeightTail Then
                            ReDim Preserve asReturn(iReturn)
                            asReturn(iReturn) = sKey.Substring(0, sKey.Length - iHeightSignLength)
                            iReturn += 1
                        End If
                    End If
                Next
                Exit Do
            Catch ex As Exception
                Thread.Sleep(1000)
                iTry += 1
            End Try
        Loop
        gReceiveProtected2 = -48
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()

        FindSignTopic = asReturn
    End Function
    ''' <summary>
    ''' Classifies a receive record by its source, applies the default QOS, retain and payload
    ''' template, and creates its feature through InitNewSensor, returning the new ref or -1.
    ''' Sources starting "HS:" become jpgFile with Misc set to DEFAULTMISC with &amp;H100 added and
    ''' &amp;H1000 and the sign bit cleared; sources ending ":color:rgb" become RGBW; all others
    ''' Text.
    ''' </summary>
    Public Function AddAssociatedDevice(oMQTT As MqttReport, sSource As String) As Integer
        Dim sName As String
        If oMQTT.Topic = "" Then sName = oMQTT.Payload
        If sSource.StartsWith("HS:") Then
            oMQTT.StatusType = StatusTypes.jpgFile
            oMQTT.Misc = CInt((DEFAULTMISC Or &H100L) And &H7FFFEFFFL)
        ElseIf sSource.Length > 9 AndAlso sSource.Substring(sSource.Length - 10) = ":color:rgb" Then
            oMQTT.StatusType = StatusTypes.RGBW
        Else
            oMQTT.StatusType = StatusTypes.Text
        End If
        oMQTT.QOS = gDefaultQOS
        oMQTT.Retain = gDefaultRetain
        oMQTT.Template = gDefaultPayloadTemplate
        ' InitNewSensor reads the record stored under sSource and builds its layout from
        ' StatusType, so the type must be set first; a source with no stored record makes it
        ' return -1.
        AddAssociatedDevice = InitNewSensor(sSource)
        SetDeviceValueString(oMQTT)
        ' Express comes from the record of the topic before the first ":" when that exists; a
        ' source without ":" takes gExpressModeDefault, and a colon source with no topic record
        ' keeps its current value.
        Dim iNum As Integer = InStr(sSource, ":")
        If iNum > 0 Then
            Dim spTopic = sSource.Substring(0, iNum - 1)
            Dim oMQTT2 As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(spTopic, oMQTT2) Then oMQTT.Express = oMQTT2.Express
        Else
            oMQTT.Express = gExpressModeDefault
        End If
    End Function

    ''' <summary>
    ''' Chooses the topic whose HomeSeer device should own a feature for sMTopic. If sMTopic already
    ''' has a live ref, the first topic registered for that feature's device is returned. Otherwise
    ''' it walks up the topic, and if nothing suitable exists it returns a name for a parent to
    ''' create.
    ''' </summary>
    Public Function FindParentTopic(sMTopic As String) As String
        Dim oMQTT As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sMTopic, oMQTT) Then
            Dim iRef As Integer = oMQTT.Ref
            If hs.DoesRefExist(iRef) Then
                ' Converts the feature ref to its device ref; with no device found this is -1, the
                ' lookup below fails and the walk runs.
                iRef = GetDeviceRefWithFeature(iRef)
                Dim asSplit As String() = New String() {}
                If MQTTReceiveRefDictionary.TryGetValue(iRef, asSplit) Then
                    Return asSplit(0)
                End If
            End If
        End If
        ' The walk starts at the part before the first ":", or before the last "/" when there is
        ' no ":", then moves to ever shorter prefixes ending before a "/". Example: "a/b/c:temp"
        ' tries "a/b/c", "a/b", then "a".
        Dim ipos As Integer = InStr(sMTopic, ":")
        If ipos = 0 Then ipos = InStrRev(sMTopic, "/")
        Dim sParent As String = ""
        Dim sChild As String = ""
        Dim bLast As Boolean = True
        oMQTT = New MqttReport
        Do While ipos > 0
            sChild = sMTopic.Substring(0, ipos - 1)
            If bLast Then
                sParent = sChild
                bLast = False
            End If
            If MQTTReceiveDictionary.TryGetValue(sChild, oMQTT) Then
                ' The first prefix with a record that is not a plugin feature decides: it is
                ' returned if it has a ref; otherwise the walk continues upward for an ancestor
                ' with a ref and falls back to this prefix when it reaches the top. Feature
                ' records are passed over.
                If oMQTT.PluginDevice <> 1 Then
                    If oMQTT.Ref <> -1 Then Return sChild
                    Do
                        ipos = InStrRev(sMTopic, "/", ipos - 1)
                        If ipos = 0 Then Return sChild
                        sParent = sMTopic.Substring(0, ipos - 1)
                        If MQTTReceiveDictionary.TryGetValue(sParent, oMQTT) Then
                            If oMQTT.Ref <> -1 Then Return sParent
                        End If
                    Loop
                Else
                    If ipos > 1 Then
                        ipos = InStrRev(sMTopic, "/", ipos - 1)
                    Else
                        Exit Do
                    End If
                End If
            Else
                ipos = InStrRev(sMTopic, "/", ipos - 1)
            End If
        Loop
        'must create parent.  Get highest level for parent, or the entire sMTopic if no "/" in sMTopic
        If sParent = "" Then
            ' With no usable record, a topic with no ":" or "/" gives topic & "_Parent"; otherwise
            ' the longest prefix is returned, such as "a/b/c" for "a/b/c:temp", so a parent can be
            ' created for it.
            Return sMTopic & "_Parent"
        Else
            Return sParent
        End If
    End Function

    ''' <summary>
    ''' Creates the HomeSeer feature for a stored receive record: takes sParentTopicIn or finds a
    ''' parent topic, makes sure the parent device exists through CreateParent, creates the feature
    ''' under it with the parent topic as address and the source's last part as type, then stores
    ''' the ref on the record, registers it in MQTTReceiveRefDictionary and builds its status and
    ''' controls. Any exception, including no record for sMTopic, is logged and gives -1.
    ''' </summary>
    Public Function InitNewSensor(sMTopic As String, Optional sParentTopicIn As String = "") As Integer
        Try
            Dim iParent As Integer, sParentTopic As String
            If sParentTopicIn = "" Then
                sParentTopic = FindParentTopic(sMTopic)
            Else
                sParentTopic = sParentTopicIn
            End If
            iParent = CreateParent(sParentTopic)
            InitNewSensor = UseNextVirtualDevice(sMTopic, sParentTopic, TypeFromSource(sMTopic), iParent, False)
            If InitNewSensor <> -1 Then
                MQTTReceiveDictionary(sMTopic).Ref = InitNewSensor
                AddToMQTTRefDictionary(InitNewSensor, sMTopic)
                UpdateDeviceProperties(MQTTReceiveDictionary(sMTopic), True)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "InitNewSensor", ex)
            InitNewSensor = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the last ":", else after the last "/", else the whole topic:
    ''' "a/b:temp" gives "temp", "a/b/c" gives "c", "abc" gives "abc".
    ''' </summary>
    Public Function TypeFromSource(sMTopic As String) As String
        Dim iPos As Integer = InStrRev(sMTopic, ":")
        If iPos > 0 Then
            Return sMTopic.Substring(iPos)
        Else
            iPos = InStrRev(sMTopic, "/")
            If iPos > 0 Then
                Return sMTopic.Substring(iPos)
            End If
        End If
        Return sMTopic
    End Function
    ''' <summary>
    ''' Returns the first associated ref that HomeSeer reports as a device rather than a feature, or
    ''' -1. HashSet order is unspecified, so with several associated devices which one is returned
    ''' is not fixed.
    ''' </summary>
    Public Function GetDeviceRefWithFeature(iFeatureRef As Integer) As Integer
        Dim AssociatedDevices As HashSet(Of Integer)
        AssociatedDevices = hs.GetPropertyByRef(iFeatureRef, EProperty.AssociatedDevices)
        If AssociatedDevices IsNot Nothing AndAlso AssociatedDevices.Count > 0 Then
            For Each iDeviceRef As Integer In AssociatedDevices
                If hs.IsRefDevice(iDeviceRef) Then Return iDeviceRef
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Returns the HomeSeer device ref for a parent topic. A cached ref in ParentDictionary is
    ''' reused while HomeSeer still has it, and a stale entry is dropped. Otherwise NewParent
    ''' supplies the ref, and each receive record exactly one level below the parent, counting parts
    ''' split on "/" or ":", takes the parent's Express flag and is saved if it changed. Example:
    ''' parent "a/b" (two parts) updates "a/b:x" and "a/b/c" but not "a/b/c:x".
    ''' </summary>
    Public Function CreateParent(sParentTopic As String) As Object
        Dim iReturn As Integer
        If ParentDictionary.TryGetValue(sParentTopic, iReturn) Then
            If hs.DoesRefExist(iReturn) Then Return iReturn Else ParentDictionary.Remove(sParentTopic)
        End If
        iReturn = -1
        Dim iLength As Integer = 0
        Dim iFirstLength As Integer = sParentTopic.Length
        ' NewParent adds a record for the topic when there is none, which the Express lookup on
        ' the next line needs.
        iReturn = NewParent(sParentTopic)
        Dim bValue As Boolean = MQTTReceiveDictionary(sParentTopic).Express
        Dim ap As String() = sParentTopic.Replace(":", "/").Split(CChar("/"))
        Dim iFirstTopicLevel As Integer = ap.Length
        'now update all the ones underneath.
        gReceiveProtected.Push(-49)

        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each sName In MQTTReceiveDictionary.Keys
                If sName.Length > iFirstLength AndAlso sName.StartsWith(sParentTopic) Then
                    Dim ac As String() = sName.Replace(":", "/").Split(CChar("/"))
                    If ac.Length = iFirstTopicLevel + 1 Then
                        Dim oMQTT As MqttReport = MQTTReceiveDictionary(sName)
                        If oMQTT.Express <> bValue Then
                            oMQTT.Express = bValue 'should be enough to update the database, oMQTT is not a clone
                            Database.SaveReceive(oMQTT)
                        End If
                    End If
                End If
            Next
        Catch
        End Try
        gReceiveProtected2 = -49
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()
        Return iReturn
    End Function
    ''' <summary>
    ''' Creates or reuses the HomeSeer parent device for a topic, makes sure a parent receive record
    ''' with PluginDevice 2, Accept on and this ref exists and is saved, then registers the ref. The
    ''' topic is added to ParentDictionary only when absent, so an existing mapping is kept.
    ''' </summary>
    Public Function NewParent(sParentTopic As String) As Integer
        Dim iReturn As Integer = -1
        Dim bNeg As Boolean = False
        'Parent type is MQTT initially
        'if this is a Sonoff topic then it may get changed to "Sonoff" type when the relay parameter is created.
        If OMGDevice(sParentTopic) Then
            'OpenMQTTGateway
            Dim asSplit As String() = sParentTopic.Split(CChar("/"))
            ' For a topic a/b/c/d, levels c and d are compared with those of every four-level
            ' ParentDictionary key; on a match that key's ref is reused and the value returned is
            ' negated.
            Dim sName As String = "/" & asSplit(2) & "/" & asSplit(3)
            'this parent entity will represent all /+/+/sName/+/ topics under one parent device
            'see if this is a device that has already been recorded
            For Each sKey As String In ParentDictionary.Keys
                Dim ass As String() = sKey.Split(CChar("/"))
                If ass.Length = 4 Then
                    If ass(2) = asSplit(2) AndAlso ass(3) = asSplit(3) Then
                        iReturn = ParentDictionary(sKey)
                        bNeg = True
                        Exit For
                    End If
                End If
            Next
        End If
        ' With no shared device a new parent device is made. The name source is the topic plus "/"
        ' plus the topic with "/" turned into "-", so under the default naming option "a/b" yields
        ' the name "a-b".
        If iReturn = -1 Then iReturn = UseNextVirtualDevice(sParentTopic & "/" & sParentTopic.Replace("/", "-"), sParentTopic, "MQTT", -1, True)

        If Not ParentDictionary.ContainsKey(sParentTopic) Then
            ParentDictionary.Add(sParentTopic, iReturn)
        End If
        Dim oMQTT As New MqttReport
        If Not MQTTReceiveDictionary.TryGetValue(sParentTopic, oMQTT) Then
            oMQTT = New MqttReport
            With oMQTT
                .Init()
                .PluginDevice = 2
                .Ref = iReturn
                .Source = sParentTopic
                .Accept = True
                ' A new parent record gets DEFAULTMISC with &H80000 set; an existing record keeps
                ' its Misc.
                .Misc = CInt(DEFAULTMISC Or &H80000L)
            End With
            MQTTReceiveDictionaryAdd(sParentTopic, oMQTT)
            Database.SaveReceive(oMQTT)
        Else
            With oMQTT
                .PluginDevice = 2
                .Ref = iReturn
                .Source = sParentTopic
                .Accept = True
            End With
            Database.SaveReceive(oMQTT)
        End If
        AddToMQTTRefDictionary(iReturn, sParentTopic)
        If bNeg Then iReturn = -iReturn
        Return iReturn
    End Function

    ''' <summary>
    ''' Creates a HomeSeer device (bIsParent) or a feature under a parent ref and returns the new
    ''' ref, or -1 when the topic is empty, nothing is created, or an exception occurs. The name is
    ''' the whole topic when gDefaultNameOption is 1, otherwise its last "/" level.
    ''' </summary>
    Public Function UseNextVirtualDevice(sTopic As String, sAddressIn As String, sType As String, iParentRefIn As Integer, bIsParent As Boolean) As Integer
        Try
            Dim sHS As String = "", sAddress As String, sRoom As String = ""
            UseNextVirtualDevice = -1
            If sTopic = "" Then
                hsWritelog(PLUGIN_NAME, "Unable to create a new HS Device because no Topic is specified with address " & sAddressIn & " and parent " & iParentRefIn.ToString)
                Exit Function
            End If

            Dim sName As String = ""
            Dim asTopic As String() = Split(sTopic, "/")
            If asTopic.Length >= 1 Then
                If gDefaultNameOption = 1 Then
                    sName = sTopic
                Else
                    sName = asTopic(UBound(asTopic))
                End If
            End If

            ' The address is split at the first ":" and sExpress keeps the ":" and what follows.
            ' Example "a/b:temp": address "a/b", sExpress ":temp", Location "b", Location2 "a".
            ' The stored HomeSeer address sType2 is "b:temp" only when level 0 is the constant
            ' prefix; for any other address it is sAddress, here "a/b". A one-level address is
            ' used for both locations.
            Dim iColon As Integer = InStr(sAddressIn, ":")
            Dim sExpress As String
            Dim sType2 As String
            If iColon > 0 Then
                sAddress = sAddressIn.Substring(0, iColon - 1)
                sExpress = sAddressIn.Substring(iColon - 1)
            Else
                sAddress = sAddressIn
                sExpress = ""
            End If
            asTopic = Split(sAddress, "/")
            If asTopic.Length = 1 Then
                sRoom = sAddress
                sHS = sAddress
                sType2 = sAddressIn
            Else
                sRoom = asTopic(1)
                sHS = asTopic(0)
                sType2 = asTopic(1) & sExpress
            End If
            If asTopic(0) <> "shellies" Then sType2 = sAddress

            ' Location option 1 replaces both locations with the configured floor and room; an
            ' empty Location2 then falls back to Location.
            If gDefaultLocationOption = 1 Then
                sHS = gDefaultFloor : sRoom = gDefaultRoom
            End If
            If sHS = "" Then sHS = sRoom

            Dim newFeature As FeatureFactory
            Dim newDevice As DeviceFactory

            Dim tp = New TypeInfo() With {.SubType = 0}
            Dim iParentRef As Integer = iParentRefIn
            ' Parent option 0 always allows a new parent device. Option 1 sends features to
            ' gDefaultParent while that ref exists, and a parent request then returns -1; if the
            ' ref is gone a new parent is allowed and the reason logged. Any other option allows
            ' no new parent, so a parent request returns -1.
            Dim bCreateNewParent As Boolean = (gDefaultParentOption = 0)
            If gDefaultParentOption = 1 Then
                Dim ref = hs.DoesRefExist(gDefaultParent)
                If ref = False Then
                    bCreateNewParent = True
                    If bIsParent Then
                        hsWritelog(PLUGIN_NAME, "New Device created for parent of " & sTopic & " because requested parent " & gDefaultParent.ToString & " does not exist")
                    End If
                Else
                    If bIsParent = False Then iParentRef = gDefaultParent
                End If
            End If

            If bIsParent AndAlso bCreateNewParent Then
                newDevice = hsNewDevice(sName)
                tp.ApiType = EApiType.Device
                tp.Type = 0
                tp.SubTypeDescription = "MQTT Topic"
                newDevice.WithLocation(sRoom)
                newDevice.WithLocation2(sHS)
                Dim nd As NewDeviceData = newDevice.PrepareForHs()
                UseNextVirtualDevice = hs.CreateDevice(nd)
            ElseIf iParentRef <> -1 Then
                newFeature = hsNewFeature(sName)
                tp.ApiType = EApiType.Feature
                tp.Type = 0
                tp.SubTypeDescription = "MQTT-" & sType
                newFeature.WithLocation(sRoom)
                newFeature.WithLocation2(sHS)
                Dim nf As NewFeatureData = newFeature.PrepareForHsDevice(iParentRef)
                UseNextVirtualDevice = hs.CreateFeatureForDevice(nf)
            ElseIf bCreateNewParent = False Then
                Exit Function
            End If

            ' Address, interface, last change and relationship are written only when a parent ref
            ' was given or substituted, so a parent device made with -1 keeps the factory values.
            If iParentRef <> -1 Then
                hs.UpdatePropertyByRef(UseNextVirtualDevice, EProperty.Address, sType2)
                hs.UpdatePropertyByRef(UseNextVirtualDevice, EProperty.Interface, PLUGIN_NAME)
                hs.UpdatePropertyByRef(UseNextVirtualDevice, EProperty.LastChange, Now)
                hs.UpdatePropertyByRef(UseNextVirtualDevice, EProperty.Relationship, tp)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "UseNextVirtualDevice", ex)
            UseNextVirtualDevice = -1
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds a live feature's HomeSeer status and controls from the record's StatusType and
    ''' value-pair table, then saves the record and copies Misc to HomeSeer. Records with
    ''' PluginDevice 0, and refs HomeSeer no longer has, are left alone. When the record has a
    ''' publish topic, Misc gets &amp;H100 added and &amp;H10 and the sign bit cleared before the
    ''' type handler runs.
    ''' </summary>
    Public Sub UpdateDeviceProperties(oMQTT As MqttReport, bCompleteButtonPair As Boolean)
        If oMQTT.PluginDevice = 0 Then Exit Sub
        Try
            Dim iType As StatusTypes = StatusTypes.Number
            Dim iRef As Integer = oMQTT.Ref
            If hs.DoesRefExist(iRef) Then
                iType = CType(oMQTT.StatusType, StatusTypes)
                Dim bPublish As Boolean = (oMQTT.Topic <> "")
                Dim dict As Generic.Dictionary(Of String, VGPItem) = oMQTT.GetVGP

                ' Existing controls are cleared first, so each handler below builds the full set.
                hs.ClearStatusControlsByRef(iRef)
                If bPublish Then oMQTT.Misc = CInt((oMQTT.Misc Or &H100L) And &H7FFFFFEFL)
                If iType = StatusTypes.List Then
                    ListType(iRef, bPublish, dict, oMQTT)
                Else
                    If iType = StatusTypes.StatusOnly Then
                        SetInitialProperties(oMQTT, iRef)
                    ElseIf iType = StatusTypes.Button OrElse iType = StatusTypes.Toggle Then
                        ' A Button or Toggle with a single pair, when bCompleteButtonPair is set,
                        ' has that pair's key split by GetPairs into two entries with values 0 and
                        ' 1; otherwise the pair table is copied across.
                        If dict.Count = 1 AndAlso bCompleteButtonPair Then
                            Dim sKey As String = "", iValue As Integer = 0
                            For Each kv In dict.Keys
                                sKey = kv : iValue = dict(sKey).HSValue
                                Exit For
                            Next
                            Dim asPayload As String() = GetPairs(sKey)
                            Dim dict2 As New Generic.Dictionary(Of String, VGPItem)
                            Dim vi As New VGPItem
                            vi.MQTTKey = asPayload(0)
                            vi.HSControl = "" : vi.HSStatus = "" : vi.HSValue = 0
                            dict2.Add(asPayload(0), vi)
                            vi.MQTTKey = asPayload(1)
                            vi.HSControl = "" : vi.HSStatus = "" : vi.HSValue = 1
                            dict2.Add(asPayload(1), vi)
                            If iType = StatusTypes.Button Then
                                ButtonType(iRef, bPublish, dict2, oMQTT)
                            Else
                                ToggleType(iRef, bPublish, dict2, oMQTT)
                            End If
                        Else
                            Dim dict2 As New Generic.Dictionary(Of String, VGPItem)
                            For Each kv In dict
                                Dim vi As New VGPItem
                                vi.MQTTKey = kv.Key
                                vi.HSControl = kv.Value.HSControl
                                vi.HSStatus = kv.Value.HSStatus
                                vi.HSValue = kv.Value.HSValue
                                dict2.Add(kv.Key, kv.Value)
                            Next
                            If iType = StatusTypes.Button Then
                                ButtonType(iRef, bPublish, dict2, oMQTT)
                            Else
                                ToggleType(iRef, bPublish, dict2, oMQTT)
                            End If
                        End If
                    ElseIf iType = StatusTypes.Sign Then
                        SignType(iRef, oMQTT)
                        oMQTT.StatusType = StatusTypes.Sign
                    ElseIf iType = StatusTypes.Number Then
                        ' Number, NumberChange, ColorHSB and CSV set StorePayload 0 and the text
                        ' fallback sets 1; other types leave it unchanged. Some branches also
                        ' write StatusType back explicitly.
                        NumberType(iRef, bPublish, oMQTT, Int32.MinValue, Int32.MaxValue)
                        oMQTT.StatusType = StatusTypes.Number
                        oMQTT.StorePayload = 0
                    ElseIf iType = StatusTypes.NumberChange Then
                        NumberType(iRef, bPublish, oMQTT, Int32.MinValue, Int32.MaxValue)
                        oMQTT.StatusType = StatusTypes.NumberChange
                        oMQTT.StorePayload = 0
                    ElseIf iType = StatusTypes.ColorPicker Then
                        ColorPickerType(iRef, bPublish, oMQTT)
                    ElseIf iType = StatusTypes.RGBW Then
                        ColorPickerType(iRef, bPublish, oMQTT)
                    ElseIf iType = StatusTypes.ColorHSB Then
                        HSBType(oMQTT, bPublish)
                        oMQTT.StorePayload = 0
                    ElseIf iType = StatusTypes.ColorXY Then
                        ColorPickerType(iRef, bPublish, oMQTT)
                    ElseIf iType = StatusTypes.CSV Then
                        CSVType(oMQTT, bPublish)
                        oMQTT.StorePayload = 0
                    ElseIf iType = StatusTypes.Slider Then

                        SliderType(iRef, bPublish, oMQTT, 100, 1)

                    ElseIf iType = StatusTypes.Slider0 Then

                        SliderType(iRef, bPublish, oMQTT, 100, 0)
                        oMQTT.StatusType = StatusTypes.Slider0

                    ElseIf iType = StatusTypes.Ramp Then

                        RampType(iRef, bPublish, oMQTT)

                    ElseIf iType = StatusTypes.jpgFile Then
                        JpgFileType(iRef, oMQTT)
                    Else
                        TextType(iRef, bPublish)
                        oMQTT.StorePayload = 1
                    End If
                End If
                Database.SaveReceive(oMQTT)
                ' HomeSeer receives Misc as UInt32.
                Dim uMisc = CType(oMQTT.Misc, UInt32)
                hs.UpdatePropertyByRef(iRef, EProperty.Misc, uMisc)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "UpdateDeviceProperties Ref=" & oMQTT.Ref.ToString & " Source=" & oMQTT.Source, ex)
        End Try
    End Sub

    Public Sub DeleteDevice(iRef As Integer)
        hs.DeleteDevice(iRef)

    End Sub
    ''' <summary>
    ''' Returns "Location Name" for a ref HomeSeer has, or empty text.
    ''' </summary>
    Public Function GetDeviceName(ByRef iRef As Integer) As String
        If hs.DoesRefExist(iRef) Then
            Dim x = hsGetDevice(iRef)
            GetDeviceName = x.Location & " " & x.Name
        Else
            GetDeviceName = ""
        End If
    End Function

    Public Function BoolToInt(ByRef bFlag As Boolean) As Short
        If bFlag Then BoolToInt = 1 Else BoolToInt = 0
    End Function
    Public Function IntToBool(ByRef iInt As Short) As Boolean
        IntToBool = (iInt <> 0)
    End Function
    ''' <summary>
    ''' Non-numeric text gives 0; numeric text beyond Integer range makes CInt throw.
    ''' </summary>
    Public Function ValidNumber(ByRef sText As String) As Integer
        If IsNumeric(sText) Then ValidNumber = CInt(sText) Else ValidNumber = 0
    End Function
    ''' <summary>
    ''' Fetches the object for a ref through GetFeatureByRef; an error is logged and gives Nothing.
    ''' </summary>
    Public Function hsGetDevice(ByRef index As Integer) As Object
        Try
            hsGetDevice = hs.GetFeatureByRef(index)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "hsGetDevice", ex)
            hsGetDevice = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a device factory owned by this plugin, named and typed generic; UseNextVirtualDevice
    ''' adds the locations and calls PrepareForHs. Errors are logged and give Nothing.
    ''' </summary>
    Public Function hsNewDevice(ByVal rootName As String) As DeviceFactory
        Try
            Dim fac As DeviceFactory = DeviceFactory.CreateDevice(PLUGIN_NAME)
            fac.WithName(rootName)
            fac.AsType(EDeviceType.Generic, 0)
            Return fac
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "hsNewDevice for " & rootName, ex)
            Return Nothing
        End Try
    End Function
    Public Function hsNewFeature(ByVal sName As String) As FeatureFactory
        Try
            Dim fac As FeatureFactory = FeatureFactory.CreateFeature(PLUGIN_NAME)
            fac.WithName(sName)
            fac.AsType(EFeatureType.Generic, 0)
            hsNewFeature = fac
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "hsNewFeature for " & sName, ex)
            hsNewFeature = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads a query-string value late-bound, which Option Strict Off permits; any exception gives
    ''' empty text.
    ''' </summary>
    Public Function hsQueryString(ByRef oRequest As Object, ByRef sKey As String) As String
        Try
            hsQueryString = oRequest.QueryString.item(sKey)
        Catch
            hsQueryString = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a table cell: the td opening with the format text, optional colspan and align
    ''' attributes, then the text and the closing td. The format text is inserted as given, so it
    ''' needs a trailing space when attributes follow: format class="a" plus a space, colspan 2 and
    ''' text x give an opening reading td class="a" colspan="2" followed by x.
    ''' </summary>
    Public Function FormatCell(ByVal strTextString As String, ByVal strFormatType As String, strColSpan As String, ByVal strAlign As String) As String

        ' "Formats a cell in an HTML table"
        Dim s As New StringBuilder
        Dim t As New StringBuilder
        Try
            t.Append(strFormatType)
            If strColSpan <> "" Then
                t.Append("colspan=""")
                t.Append(strColSpan)
                t.Append(""" ")
            End If
            If strAlign <> "" Then
                t.Append("align=""")
                t.Append(strAlign)
                t.Append(""" ")
            End If
            s.Append("<td ")
            s.Append(t.ToString)
            s.Append(">")
            s.Append(strTextString)
            s.Append("</td>")
            t = Nothing
            FormatCell = s.ToString
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FormatCell", ex)
            FormatCell = ""
        End Try
    End Function
    ''' <summary>
    ''' Formats as year-month-day and 24-hour time with the invariant culture, so output does not
    ''' depend on the host's regional settings.
    ''' </summary>
    Public Function StdTime(ByVal theDate As DateTime) As String
        Return theDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Tries VB IsNumeric and CDbl first, which follow the current culture; otherwise parses with
    ''' Double.TryParse after replacing gDecimal by "." when gDecimal is not ".". Text that cannot
    ''' be parsed gives 0.
    ''' </summary>
    Public Function InternationalDecimal(sNumber As String) As Double
        If IsNumeric(sNumber) Then
            Return CDbl(sNumber)
        End If
        If gDecimal = "." Then
            Dim dDecimal As Double
            If Double.TryParse(sNumber, dDecimal) Then Return dDecimal Else Return 0
        Else
            Try
                Dim dDecimal As Double
                If Double.TryParse(Replace(sNumber, gDecimal, "."), dDecimal) Then Return dDecimal Else Return 0
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function
    ''' <summary>
    ''' Encodes each character by XOR with a key character chosen cyclically and writes the
    ''' resulting codes as decimal numbers joined by ".". The key position starts one past the first
    ''' character: with key "AB" the first text character uses "B", the next "A". Example: key "AB"
    ''' and text "A" give 66 XOR 65 = 3, so the output is "3". DeCryptVBS reverses this with the
    ''' same key.
    ''' </summary>
    Public Function CryptVBS(ByVal text As String, Key As String) As String
        If text = "" Then Return ""
        If text Is Nothing Then Return ""
        Dim lk As Integer, i As Integer, j As Integer, m As Integer, s As String, c As String, k As Integer, x As String
        lk = Len(Key)
        s = ""
        j = 0
        For i = 1 To Len(text)
            j = (j + 1) Mod lk
            c = Mid(text, i, 1)
            m = Asc(c)
            k = Asc(Mid(Key, j + 1, 1))
            x = Chr(m Xor k)
            s = s & "." & Asc(x)
        Next
        Return Mid(s, 2)
    End Function
    ''' <summary>
    ''' Reverses CryptVBS: splits on ".", skips non-numeric parts, turns each number into a
    ''' character, then XORs with the same cyclic key. Example: "3" with key "AB" gives Chr(3 XOR
    ''' 66) = "A". j starts at 0 as an uninitialised local Integer. Errors are logged and give empty
    ''' text.
    ''' </summary>
    Public Function DeCryptVBS(sText As String, Key As String) As String
        Try
            Dim lk As Integer, i As Integer, j As Integer, m As Integer, s As String, c As String, k As Integer, x As String
            Dim sReturn As String
            sReturn = ""
            If sText <> "" Then
                Dim as1 As String()
                If InStr(sText, ".") > 0 Then
                    as1 = Split(sText, ".")
                Else
                    as1 = {sText}
                End If
                For i = 0 To as1.Length - 1
                    If IsNumeric(as1(i)) Then sReturn = sReturn & Chr(CInt(as1(i)))
                Next
                lk = Len(Key)
                s = ""

                For i = 1 To Len(sReturn)
                    j = (j + 1) Mod lk
                    c = Mid(sReturn, i, 1)
                    m = Asc(c)
                    k = Asc(Mid(Key, j + 1, 1))
                    x = Chr(m Xor k)
                    s = s & x
                Next
                DeCryptVBS = s
            Else
                DeCryptVBS = ""
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "DeCryptVBS Key=" & Key, ex)
            DeCryptVBS = ""
        End Try
    End Function
    ''' <summary>
    ''' Replaces "&amp;nbsp;" with a space and drops bare "&amp;nbsp", then repeatedly cuts the
    ''' earliest tag, a real "&lt;" or an escaped "&amp;lt;", whichever comes first, through the
    ''' nearest closing "&gt;" or "&amp;gt;". Entity matching ignores case. It stops at the first
    ''' opener without a closer and keeps the rest. Example: "a&lt;b&gt;c" becomes "ac".
    ''' </summary>
    Public Function StripHTML(ByVal strText As String) As String
        Dim intPosition As Integer, iPos2 As Integer, ipos3 As Integer, ipos4 As Integer
        Dim s As String
        Try
            s = Replace(Replace(strText, "&nbsp;", " ", 1, -1, CompareMethod.Text), "&nbsp", "", 1, -1, CompareMethod.Text)

            Do
                intPosition = InStr(1, s, "<")
                iPos2 = InStr(1, s, "&lt;", CompareMethod.Text)
                If intPosition = 0 Then
                    intPosition = iPos2
                ElseIf iPos2 < intPosition AndAlso iPos2 > 0 Then
                    intPosition = iPos2
                End If
                If intPosition > 0 Then
                    ipos3 = InStr(intPosition + 1, s, ">")
                    ipos4 = InStr(intPosition + 1, s, "&gt;", CompareMethod.Text)
                    If ipos3 = 0 Then
                        If ipos4 > 0 Then ipos3 = ipos4 + 3
                    ElseIf ipos4 < ipos3 AndAlso ipos4 > 0 Then
                        ipos3 = ipos4 + 3
                    End If
                    ' A tag at the start keeps only what follows; a tag ending before the last
                    ' character keeps both sides; a tag running to the end keeps only what
                    ' precedes it.
                    If ipos3 > 0 Then
                        If intPosition = 1 Then
                            s = s.Substring(ipos3)
                        ElseIf ipos3 < s.Length Then
                            s = s.Substring(0, intPosition - 1) & s.Substring(ipos3)
                        Else
                            s = s.Substring(0, intPosition - 1)
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            Return s
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "StripHTML", ex)
            StripHTML = ""
        End Try

    End Function
    ''' <summary>
    ''' Watches the sign image folder when gSignFile is non-zero. gSignFilePath is either a folder
    ''' or a path containing "jpg", whose folder before the last separator is watched. Event
    ''' raising, the *.jpg filter and LastWrite notifications are set only when gLinux is false.
    ''' </summary>
    Public Sub SetupFolderMonitor()
        Try
            If gSignFile = 0 Then Exit Sub
            Dim sDirectory As String = ""
            Dim bDirectory As Boolean = Directory.Exists(gSignFilePath) AndAlso Not File.Exists(gSignFilePath)
            'is gSignFilePath a directory or a file?
            If Not bDirectory Then  'something with extension .jpg
                Dim iDot As Integer = InStr(gSignFilePath, "jpg", CompareMethod.Text)
                If iDot > 0 Then
                    iDot = InStrRev(gSignFilePath, slash)
                    If iDot > 0 Then
                        sDirectory = gSignFilePath.Substring(0, iDot - 1)
                    End If
                End If
            Else    'file is a directory then
                sDirectory = gSignFilePath
            End If
            If sDirectory = "" Then Exit Sub
            Dim watchFolder As New FileSystemWatcher(sDirectory)
            hsWritelog("branelorMQTT Debug", "FolderMonitor 4")
            AddHandler watchFolder.Created, AddressOf OnChanged
            AddHandler watchFolder.Changed, AddressOf OnChanged

            If Not gLinux Then
                With watchFolder
                    .EnableRaisingEvents = True
                    .IncludeSubdirectories = False
                    .Filter = "*.jpg"
                    .NotifyFilter = NotifyFilters.LastWrite
                End With
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SetupFolderMonitor ", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the path of the latest .jpg created or changed, compared case-insensitively, in
    ''' gSignChangedImageFile while gSignFile is positive.
    ''' </summary>
    Public Sub OnChanged(source As Object, e As FileSystemEventArgs)
        If gSignFile > 0 Then
            If e.FullPath.Substring(e.FullPath.Length - 4).ToLower = ".jpg" Then
                gSignChangedImageFile = e.FullPath
            End If
        End If
    End Sub
    ''' <summary>
    ''' Collects a ref's pair-control value, Location, Location2 and parent name and hands them on;
    ''' the argument order puts Location2 before Location.
    ''' </summary>
    Public Sub AddDeviceToInfluxDictionary(iRef As Integer, sTag As String)
        Dim sPairName As String
        sPairName = hs.GetPropertyByRef(iRef, EProperty.PairControlValue)
        Dim sMQTTRoom As String, sMQTTDevice As String, sMQTTParent As String
        sMQTTRoom = hs.GetPropertyByRef(iRef, EProperty.Location)
        sMQTTDevice = hs.GetPropertyByRef(iRef, EProperty.Location2)
        sMQTTParent = GetParentName(iRef)
        AddToInfluxFieldNameDictionary(iRef, sMQTTDevice, sMQTTRoom, sMQTTParent, sPairName, sTag)
    End Sub
    ''' <summary>
    ''' Drops everything from the last ":", so "host:1883" gives "host"; text without ":" is
    ''' returned as is.
    ''' </summary>
    Public Function IPOnly(sIPandPort As String) As String
        If sIPandPort = "" Then Return ""
        Dim iColon As Integer = InStrRev(sIPandPort, ":")
        If iColon = 0 Then Return sIPandPort
        Return sIPandPort.Substring(0, iColon - 1)
    End Function
    ''' <summary>
    ''' Trims only leading and trailing spaces and tabs (Chr(9) and vbTab are the same character);
    ''' other whitespace such as CR or LF is kept.
    ''' </summary>
    Public Function TrimAll(str As String) As String
        Dim sChar, sReturn As String
        sReturn = str
        Do While sReturn.Length > 0
            sChar = sReturn.Substring(0, 1)
            Select Case sChar
                Case Chr(9), " ", vbTab
                    sReturn = sReturn.Substring(1)
                Case Else : Exit Do
            End Select
        Loop
        Do While sReturn.Length > 0
            sChar = sReturn.Substring(sReturn.Length - 1, 1)
            Select Case sChar
                Case Chr(9), " ", vbTab
                    sReturn = sReturn.Substring(0, sReturn.Length - 1)
                Case Else : Exit Do
            End Select
        Loop
        TrimAll = sReturn
    End Function
    ''' <summary>
    ''' Returns the exception's stack trace with file and line information plus " Line n" for the
    ''' top frame; n is 0 when no symbol file is available.
    ''' </summary>
    Public Function StackTrace(ex As Exception) As String
        Dim st As Diagnostics.StackTrace = New Diagnostics.StackTrace(ex, True)
        Dim sf As StackFrame = st.GetFrame(0)
        Dim Line As Integer = sf.GetFileLineNumber
        StackTrace = st.ToString & " Line " & Line.ToString
    End Function
    ''' <summary>
    ''' Finds a value by text search rather than JSON parsing, at the first "key": occurrence with
    ''' no space before the value. A quoted value runs to the next quote, an array to the next "]",
    ''' anything else to the next "," or, if none, the next "}". Quotes and brackets are not
    ''' returned. Example: in {"a":"xy","b":5}, key a gives xy and key b gives 5. A missing key or
    ''' closer gives empty text.
    ''' </summary>
    Public Function GetJSONItem(sKey As String, sPayload As String) As String
        Dim iPos As Integer, iPos2 As Integer, sEndText As String
        iPos = InStr(sPayload, Chr(34) & sKey & Chr(34) & ":")
        If iPos = 0 Then Return ""
        iPos += sKey.Length + 3
        Dim sChar = sPayload.Substring(iPos - 1, 1)
        If sChar = Chr(34) Then
            sEndText = Chr(34)
        ElseIf sChar = "[" Then
            sEndText = "]"
        Else
            sEndText = ","
        End If
        iPos2 = InStr(iPos + 1, sPayload, sEndText)
        If iPos2 = 0 Then
            iPos2 = InStr(iPos + 1, sPayload, "}")
            If iPos2 = 0 Then
                Return ""
            End If
        End If
        If sEndText = "," Then
            Return sPayload.Substring(iPos - 1, iPos2 - iPos)
        Else
            Return sPayload.Substring(iPos, iPos2 - iPos - 1)
        End If
    End Function
    ''' <summary>
    ''' Copies properties, status controls and graphics from one feature to another, skipping the
    ''' identity and placement properties named in the Select; each property copy has its own Try so
    ''' one that fails does not stop the rest. Then, for every pair of topics registered to the two
    ''' refs, the target topic's record is replaced by a clone of the source topic's record that
    ''' keeps the target's payloads, ref list, Source and Ref, with its publish topic rewritten by
    ''' replacing the source's Source text with the target's.
    ''' </summary>
    Public Sub CloneFeature(iSourceRef As Integer, iTargetRef As Integer)
        If hs.DoesRefExist(iSourceRef) Then
            If hs.DoesRefExist(iTargetRef) Then
                Dim names As Array = [Enum].GetNames(GetType(EProperty))
                Dim values As Array = [Enum].GetValues(GetType(EProperty))
                For i As Integer = 0 To names.Length - 1
                    Try
                        Dim s = CStr(names(i))
                        Console.WriteLine(s)
                        Select Case s
                            Case "Ref", "Name", "Location", "Location2", "Interface", "LastChange", "Relationship", "AssociatedDevices", "Status", "Address", "StatusControls", "StatusGraphics", "Image", "DisplayedStatus", "FeatureDisplayType"
                            Case Else
                                Dim iProperty = CInt(values(i))
                                Dim o = hs.GetPropertyByRef(iSourceRef, iProperty)
                                If o IsNot Nothing Then
                                    hs.UpdatePropertyByRef(iTargetRef, iProperty, o)
                                End If
                        End Select
                    Catch : End Try
                Next
                hs.ClearStatusControlsByRef(iTargetRef)
                Try
                    Dim oControlCollection As StatusControlCollection = hs.GetStatusControlCollectionByRef(iSourceRef)
                    Dim oControls = oControlCollection.GetControlsForRange(Int32.MinValue, Int32.MaxValue)
                    If oControls IsNot Nothing Then
                        For Each oControl As StatusControl In oControls
                            hs.AddStatusControlToFeature(iTargetRef, oControl)
                        Next
                    End If
                Catch ex As Exception
                End Try
                hs.ClearStatusGraphicsByRef(iTargetRef)
                Dim x = hs.GetStatusGraphicsByRef(iSourceRef)
                If x IsNot Nothing Then
                    For Each g As StatusGraphic In x
                        ' A graphic without a target range gets 0 to 0 before it is added.
                        If g.TargetRange Is Nothing Then g.TargetRange = New ValueRange(0, 0)
                        hs.AddStatusGraphicToFeature(iTargetRef, g)
                    Next
                End If
                If MQTTReceiveRefDictionary.ContainsKey(iSourceRef) Then
                    If MQTTReceiveRefDictionary.ContainsKey(iTargetRef) Then
                        Dim asKeys1 As String() = MQTTReceiveRefDictionary(iSourceRef)
                        Dim asKeys2 As String() = MQTTReceiveRefDictionary(iTargetRef)
                        For Each sSource As String In asKeys1
                            For Each sTarget As String In asKeys2
                                If MQTTReceiveDictionary.ContainsKey(sSource) AndAlso MQTTReceiveDictionary.ContainsKey(sTarget) Then
                                    Dim oDTarget As MqttReport = MQTTReceiveDictionary(sSource)
                                    Dim oDSource As MqttReport = MQTTReceiveDictionary(sTarget)
                                    With oDSource
                                        Dim oNew As MqttReport = oDTarget.Clone
                                        oNew.LastPublishedPayload = .LastPublishedPayload
                                        oNew.Payload = .Payload
                                        oNew.RefList = .RefList
                                        oNew.Source = .Source
                                        oNew.Ref = .Ref
                                        oNew.Topic = Replace(oDTarget.Topic, oDTarget.Source, oDSource.Source)
                                        ' The entry is removed and re-added because the clone is a
                                        ' new object; the database then gets the new record.
                                        MQTTReceiveDictionaryRemove(sTarget)
                                        MQTTReceiveDictionaryAdd(sTarget, oNew)
                                        Database.SaveReceive(oNew)
                                    End With

                                End If
                            Next
                        Next

                    End If
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Has gMe rebuild its triggers, then copies its two source lists into the module globals.
    ''' </summary>
    Public Sub RebuildEventTriggers()
        gMe.RebuildTriggers()
        Trigger1SourceList = gMe.Trigger1SourceList
        Trigger2SourceList = gMe.Trigger2SourceList
    End Sub
    ''' <summary>
    ''' First address from GetNetworkIP, or Nothing when there is none.
    ''' </summary>
    Public Function GetMyIP() As Net.IPAddress
        Dim asA As List(Of Net.IPAddress) = GetNetworkIP(False)
        If asA.Count = 0 Then Return Nothing Else Return asA(0)
    End Function
    Public Function GetMyIPs() As Net.IPAddress()
        Dim asA As List(Of Net.IPAddress) = GetNetworkIP(True)
        If asA.Count = 0 Then Return Nothing Else Return asA.ToArray
    End Function
    ''' <summary>
    ''' Resolves the host's own addresses and keeps IPv4 ones whose text starts with one of the
    ''' three listed prefixes, without duplicates; with bGetAll False it stops at the first match.
    ''' </summary>
    Public Function GetNetworkIP(bGetAll As Boolean) As List(Of Net.IPAddress)
        Dim asReturn As New List(Of Net.IPAddress)
        Dim host = Net.Dns.GetHostEntry(Net.Dns.GetHostName)
        For Each ip As Net.IPAddress In host.AddressList
            If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                Dim sIP As String = ip.ToString
                If sIP.StartsWith("192.") OrElse sIP.StartsWith("10.") OrElse sIP.StartsWith("172.") Then
                    If Not asReturn.Contains(ip) Then asReturn.Add(ip)
                    If Not bGetAll Then Exit For
                End If

            End If
        Next
        Return asReturn
    End Function
    ''' <summary>
    ''' Deserializes JSON to T with Newtonsoft.Json, using jsonSettings when given. Empty or null
    ''' data, or any failure, returns the default of T; failures go to the debug trace with the raw
    ''' data.
    ''' </summary>
    Public Function ToClass(Of T)(ByVal data As String, Optional ByVal jsonSettings As JsonSerializerSettings = Nothing) As T
        Dim tType As T = Nothing
        Try
            If Not String.IsNullOrEmpty(data) Then
                tType = If(jsonSettings Is Nothing, JsonConvert.DeserializeObject(Of T)(data), JsonConvert.DeserializeObject(Of T)(data, jsonSettings))
            End If
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "ToClass Deserialize failure " & data, ex)
        End Try
        Return tType
    End Function
    ''' <summary>
    ''' Converts between byte RGB and HSL with hue in whole degrees (truncated, 0 to 360) and
    ''' saturation and lightness in 0 to 1.
    ''' </summary>
    Public Class HSLRGB

        Public Structure RGB
            Public Sub New(ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte)
                mR = red
                mG = green
                mB = blue
            End Sub

            Private mR As Byte
            Private mG As Byte
            Private mB As Byte

            Public Property R() As Byte
                Get
                    Return mR
                End Get
                Set(ByVal value As Byte)
                    mR = value
                End Set
            End Property

            Public Property G() As Byte
                Get
                    Return mG
                End Get
                Set(ByVal value As Byte)
                    mG = value
                End Set
            End Property

            Public Property B() As Byte
                Get
                    Return mB
                End Get
                Set(ByVal value As Byte)
                    mB = value
                End Set
            End Property

            ''' <summary>
            ''' An overload taking RGB; the inherited Equals(Object) keeps the default structure
            ''' comparison.
            ''' </summary>
            Public Function Equals(ByVal other As RGB) As Boolean
                Return (Me.R = other.R) AndAlso (Me.G = other.G) AndAlso (Me.B = other.B)
            End Function
        End Structure

        Public Structure HSL
            Public Sub New(ByVal hue As Integer, ByVal saturation As Single, ByVal lightness As Single)
                mH = hue
                mS = saturation
                mL = lightness
            End Sub

            Private mH As Integer
            Private mS As Single
            Private mL As Single

            Public Property H() As Integer
                Get
                    Return mH
                End Get
                Set(ByVal value As Integer)
                    mH = value
                End Set
            End Property

            Public Property S() As Single
                Get
                    Return mS
                End Get
                Set(ByVal value As Single)
                    mS = value
                End Set
            End Property

            Public Property L() As Single
                Get
                    Return mL
                End Get
                Set(ByVal value As Single)
                    mL = value
                End Set
            End Property

            Public Function Equals(ByVal other As HSL) As Boolean
                Return (Me.H = other.H) AndAlso (Me.S = other.S) AndAlso (Me.L = other.L)
            End Function
        End Structure

        ''' <summary>
        ''' Normalises channels to 0 to 1; L is (max + min) / 2, S is delta divided by (max + min)
        ''' or by (2 - max - min) depending on L, and hue comes from whichever channel is largest,
        ''' wrapped into 0 to 1 and truncated to whole degrees. Example: (255, 0, 0) gives max 1,
        ''' min 0, L 0.5, S 1 and hue 0, so H 0.
        ''' </summary>
        Public Shared Function RGBToHSL(ByVal inRGB As RGB) As HSL
            Dim oHSL As New HSL()

            ' normalize red, green and blue values
            Dim r As Single = (CSng(inRGB.R) / 255.0F)
            Dim g As Single = (CSng(inRGB.G) / 255.0F)
            Dim b As Single = (CSng(inRGB.B) / 255.0F)

            Dim min As Single = Math.Min(Math.Min(r, g), b)
            Dim max As Single = Math.Max(Math.Max(r, g), b)

            Dim delta As Single = max - min

            oHSL.L = (max + min) / 2.0F

            If delta = 0 Then
                'This is a gray, no chroma...
                oHSL.H = 0
                oHSL.S = 0.0F
            Else
                'Chromatic data...
                oHSL.S = If(oHSL.L <= 0.5, (delta / (max + min)), (delta / (2.0F - max - min)))

                Dim hue As Single

                ' Each branch starts the hue in the sector of the largest channel (0, 1/3 or 2/3
                ' of a turn) and shifts it by the difference of the other two.
                If r = max Then
                    hue = ((g - b) / 6.0F) / delta
                ElseIf g = max Then
                    hue = (1.0F / 3.0F) + ((b - r) / 6.0F) / delta
                Else
                    hue = (2.0F / 3.0F) + ((r - g) / 6.0F) / delta
                End If

                If hue < 0 Then
                    hue += 1
                End If
                If hue > 1 Then
                    hue -= 1
                End If

                oHSL.H = CInt(Fix(hue * 360.0F))
            End If

            Return oHSL
        End Function

        ''' <summary>
        ''' Gray (S 0) is L times 255, truncated, in all channels. Otherwise v2 and v1 are the upper
        ''' and lower channel levels and each channel samples HueToRGB at hue + 1/3, hue and hue -
        ''' 1/3. Example H 0, S 1, L 0.5: v2 = 1, v1 = 0; red at 1/3 gives 1, so 255; green at 0
        ''' gives 0; blue wraps to about 2/3, giving about 0; result (255, 0, 0).
        ''' </summary>
        Public Shared Function HSLToRGB(ByVal inHSL As HSL) As RGB
            Dim oRGB As New RGB()

            Dim r As Byte = 0, g As Byte = 0, b As Byte = 0

            If inHSL.S = 0 Then
                r = CByte(Fix(inHSL.L * 255.0F))
                g = CByte(Fix(inHSL.L * 255.0F))
                b = CByte(Fix(inHSL.L * 255.0F))
            Else
                Dim v1, v2 As Single
                Dim hue As Single = CSng(inHSL.H) / 360.0F

                v2 = If((inHSL.L < 0.5), (inHSL.L * (1.0F + inHSL.S)), ((inHSL.L + inHSL.S) - (inHSL.L * inHSL.S)))
                v1 = 2 * inHSL.L - v2

                r = CByte(Fix(255 * HueToRGB(v1, v2, hue + (1.0F / 3.0F))))
                g = CByte(Fix(255 * HueToRGB(v1, v2, hue)))
                b = CByte(Fix(255 * HueToRGB(v1, v2, hue - (1.0F / 3.0F))))
            End If

            oRGB = New RGB(r, g, b)

            Return oRGB
        End Function

        ''' <summary>
        ''' Channel ramp over one hue turn: wraps vH into 0 to 1, rises from v1 to v2 over the first
        ''' sixth, holds v2 up to one half, falls back to v1 by two thirds and holds v1 after that.
        ''' </summary>
        Private Shared Function HueToRGB(ByVal v1 As Single, ByVal v2 As Single, ByVal vH As Single) As Single
            If vH < 0 Then
                vH += 1
            End If

            If vH > 1 Then
                vH -= 1
            End If

            If (6.0F * vH) < 1 Then
                Return (v1 + (v2 - v1) * 6.0F * vH)
            End If

            If (2.0F * vH) < 1 Then
                Return v2
            End If

            If (3.0F * vH) < 2 Then
                Return (v1 + (v2 - v1) * ((2.0F / 3.0F) - vH) * 6.0F)
            End If

            Return v1
        End Function
    End Class
End Module
