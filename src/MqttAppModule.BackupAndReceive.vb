Imports HomeSeer.PluginSdk
Imports System.Data.Odbc
Imports System.IO
Imports MQTTnet
Imports MQTTnet.Client
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports BluetoothBeacon
Imports MQTTnet.Server
Imports System.Runtime.InteropServices
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Module MqttAppModule

#Region "Declarations other there and hsCommon"



#End Region

    ''' <summary>
    ''' Dated folder name built from year-month-day without zero padding, e.g. 2-digit month 3 gives
    ''' "-3-". DirSize later splits top-level names on "-" and needs exactly three numeric parts to
    ''' count a folder as a backup set, so the format here and that parse must stay in step.
    ''' </summary>
    Private Sub BackupFiles()
        Try
            Dim sDateName As String
            sDateName = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
            Dim sBackupFolderName As String = gBackupDatabase & slash & sDateName
            If Not Directory.Exists(sBackupFolderName) Then Directory.CreateDirectory(sBackupFolderName)

            Dim configFolder As String = gHomeseerPath & slash & CONFIG
            Dim scriptFolder As String = gHomeseerPath & slash & "scripts"
            Dim datajsonFile As String = gHomeseerPath & slash & "Data" & slash & "HomeSeerData.json"

            ' The temp folder under the backup root is a staging area. Every source is first
            ' copied here and then zipped into the dated folder, so that only files picked by
            ' CopyDirectory's schedule end up in the archive.
            Dim sTempFolderName As String = gBackupDatabase & slash & "temp"
            If Not Directory.Exists(sTempFolderName) Then Directory.CreateDirectory(sTempFolderName)
            Dim configStagingFolder As String = sTempFolderName & slash & CONFIG
            Dim dataStagingFolder As String = sTempFolderName & slash & "Data"
            Dim hsdataStagingFolder As String = sTempFolderName & slash & "HSData"
            Dim scriptStagingFolder As String = sTempFolderName & slash & "scripts"

            ' Staging is emptied before copying because CopyDirectory uses File.Copy without
            ' overwrite. Anything left over from an earlier or failed run would make the copy
            ' throw and lose that folder's backup.
            Dim dir As DirectoryInfo = New DirectoryInfo(sTempFolderName)
            For Each subDir As DirectoryInfo In dir.EnumerateDirectories()
                subDir.Delete(True)
            Next

            ' Each result is True only if at least one file was copied. A source with nothing new
            ' on a non-full day yields no staging folder and so no zip.
            Dim bCopiedConfig As Boolean = CopyDirectory(configFolder, configStagingFolder)
            Dim bCopiedData As Boolean = CopyDirectory(gDataPath, dataStagingFolder)
            ' When history lives in its own folder, its database file is copied and zipped at once
            ' rather than through CopyDirectory. It is therefore taken on every run regardless of
            ' the modulo schedule.
            If gDataPath <> gHistoryPath Then
                Dim sCopyPath As String = sTempFolderName & slash & HISTORY
                If Not Directory.Exists(sCopyPath) Then Directory.CreateDirectory(sCopyPath)

                If File.Exists(gHistoryPath & slash & "zalreVexhistory.db") Then
                    ' gBackupUnderway is raised around the file copy and lowered afterwards even
                    ' if the copy fails, because the inner Catch only logs.
                    gBackupUnderway = True
                    Try
                        File.Copy(gHistoryPath & slash & "zalreVexhistory.db", sCopyPath & slash & "zalreVexhistory.db")
                    Catch ex As Exception
                        hsWritelogEx(PLUGIN_NAME, "Unable to copy History.db for backup", ex)
                    End Try
                    gBackupUnderway = False
                    CompressDirectory(sCopyPath, sBackupFolderName)
                End If
            End If
            Dim bCopiedScripts As Boolean = CopyDirectory(scriptFolder, scriptStagingFolder)
            Dim bCopieddatajson As Boolean = File.Exists(datajsonFile)
            ' Both statements after Then belong to the single-line If. The staging folder is only
            ' created, and the JSON file only copied, when the file exists.
            If bCopieddatajson Then Directory.CreateDirectory(hsdataStagingFolder) : File.Copy(datajsonFile, hsdataStagingFolder & slash & "HomeSeerData.json")

            ' Each staging folder becomes a zip named after it, e.g. ...\temp\Config becomes
            ' <dated folder>\Config.zip. A zip of the same name from an earlier run that day is
            ' replaced.
            If bCopiedConfig Then CompressDirectory(configStagingFolder, sBackupFolderName)
            If bCopiedData Then CompressDirectory(dataStagingFolder, sBackupFolderName)
            If bCopiedScripts Then CompressDirectory(scriptStagingFolder, sBackupFolderName)
            If bCopieddatajson Then CompressDirectory(hsdataStagingFolder, sBackupFolderName)

            ' Staging is cleared again after zipping, so the temp folder holds no subfolders
            ' between runs and DirSize ignores it at the top level anyway.
            dir = New DirectoryInfo(sTempFolderName)
            For Each subDir As DirectoryInfo In dir.EnumerateDirectories()
                subDir.Delete(True)
            Next

            ' Extra sources are a semicolon-separated list of folder paths; each is staged and
            ' zipped separately into the same dated folder.
            If gBackupExtra <> "" Then
                Dim aBackupExtra As String() = gBackupExtra.Split(";"c)
                For Each sBackupExtra As String In aBackupExtra
                    BackupExtraFiles(sBackupExtra, sBackupFolderName)
                Next
            End If

            ' Trimming runs only after a successful pass; an exception above skips it and just
            ' clears the underway flag.
            TrimBackup()
            Exit Sub
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Failure during BackupFiles", ex)
            gBackupUnderway = False
        End Try
    End Sub

    ''' <summary>
    ''' Deletes whole dated backup folders, oldest first, to satisfy both an age limit and a size
    ''' limit. It needs dirInfoDictionary to be filled by DirSize, which only records top-level
    ''' folders whose names parse as year-month-day.
    ''' </summary>
    Public Sub TrimBackup()
        Dim sFolder As String = gBackupDatabase
        Try

            ' The dictionary is replaced before DirSize runs, because DirSize adds each dated
            ' folder by full path and would throw on a duplicate key from an earlier call.
            dirInfoDictionary = New Dictionary(Of String, DirInfo)

            ' Total counts only files inside dated folders; loose files at the backup root and
            ' non-dated folders such as temp are left out.
            Dim iSize As Long = DirSize(New IO.DirectoryInfo(sFolder))
            Dim iRemove As Long = 0
            ' Keyed by the date parsed from the folder name, so iteration runs oldest to newest.
            ' Two names that parse to the same date, e.g. differently padded numbers, keep only
            ' the first one seen.
            Dim dirList As SortedDictionary(Of DateTime, DirInfo) = New SortedDictionary(Of DateTime, DirInfo)
            For Each oDirInfo As DirInfo In dirInfoDictionary.Values
                If Not dirList.ContainsKey(oDirInfo.createDate) Then
                    dirList.Add(oDirInfo.createDate, oDirInfo)
                End If
            Next

            ' Limit in bytes is the setting times 900,000,000. For example, 2 gives 1,800,000,000
            ' bytes.
            Dim iMaxSize As Long = gAllocatedBackupSize * 9 * 100000000

            ' A setting of 0 or less disables the size limit, leaving iRemove at 0.
            If gAllocatedBackupSize > 0 And iSize > iMaxSize Then
                ' Example: total 2,000,000,000 with a limit of 1,800,000,000 gives iRemove
                ' 200,000,000. Folders of 150,000,000 and 100,000,000 are deleted oldest first,
                ' after which iRemove is -50,000,000 and deletion stops.
                iRemove = iSize - iMaxSize
            End If

            ' Threshold is today's midnight minus gBackupDuration days; a duration of 0 or less
            ' disables age-based deletion in the loop below.
            Dim ThresholdDate As DateTime = DateAdd(DateInterval.Day, 0 - gBackupDuration, DateSerial(Now.Year, Now.Month, Now.Day))
            For Each oDirInfo As DirInfo In dirList.Values
                ' Expired folders are deleted whatever the size budget, and their size still
                ' counts toward iRemove, so they reduce how many newer folders must go.
                If oDirInfo.createDate < ThresholdDate And gBackupDuration > 0 Then
                    iRemove = iRemove - oDirInfo.size
                    Directory.Delete(oDirInfo.fileName, True)
                Else
                    If iRemove > 0 Then
                        Directory.Delete(oDirInfo.fileName, True)
                        iRemove = iRemove - oDirInfo.size
                    End If
                End If
            Next

            Return
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "TrimBackup " & sFolder, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stages one extra folder under temp, zips it into the dated backup folder and clears staging
    ''' again. A path that does not exist is skipped silently.
    ''' </summary>
    Private Sub BackupExtraFiles(sSourcePathIn As String, sBackupPath As String)
        Try
            Dim sSourcePath As String
            ' A trailing separator is dropped so the derived zip name has no empty last segment.
            If sSourcePathIn.EndsWith(slash) Then
                sSourcePath = sSourcePathIn.Substring(0, sSourcePathIn.Length - 1)
            Else
                sSourcePath = sSourcePathIn
            End If

            If Not Directory.Exists(sSourcePath) Then Return
            ' The whole path becomes one flat name, e.g. C:\Tools\Cfg becomes C--Tools-Cfg, which
            ' keeps extras from different drives or folders apart.
            Dim FolderName As String = sSourcePath.Replace("\", "-").Replace("/", "-").Replace(":", "-")

            Dim sTempFolderName As String = gBackupDatabase & slash & "temp"
            Dim sCopyPath As String = sTempFolderName & slash & FolderName
            Dim bCopied As Boolean = CopyDirectory(sSourcePath, sCopyPath)
            If bCopied Then CompressDirectory(sCopyPath, sBackupPath)

            Dim dir As DirectoryInfo = New DirectoryInfo(sTempFolderName)
            For Each subDir As DirectoryInfo In dir.EnumerateDirectories()
                subDir.Delete(True)
            Next

        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "BackupExtra Source: " & sSourcePathIn & " Dest: " & sBackupPath, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Archive name is the last path segment of sourcePath plus ".zip", placed directly in
    ''' destPath.
    ''' </summary>
    Private Sub CompressDirectory(sourcePath As String, destPath As String)
        Try
            'compress directory

            Dim iLoc As Integer = InStrRev(sourcePath, slash)
            ' InStrRev is 1-based, so iLoc is the position of the last separator. A path with no
            ' separator (0) or only a leading one (1) is not zipped at all.
            If iLoc > 1 Then

                ' Substring(iLoc - 1) keeps the separator. For "C:\b\temp\Config", iLoc is 10, so
                ' "\Config" is appended to destPath to form destPath\Config.zip.
                Dim archive As String = destPath & sourcePath.Substring(iLoc - 1) & ".zip"
                ' CreateFromDirectory fails if the archive exists, so a zip from an earlier run
                ' the same day is removed first.
                If (File.Exists(archive)) Then File.Delete(archive)
                IO.Compression.ZipFile.CreateFromDirectory(sourcePath, archive)

            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Failure trying to make backup for " & sourcePath & " to " & destPath, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the plugin's debug text file into a subfolder of the plugin's html folder, zips that
    ''' subfolder next to it, then deletes the copied text. It returns False when there is no debug
    ''' file or a step throws.
    ''' </summary>
    Public Function CompressDebugFile() As Boolean
        Try
            'test/validate data file
            Dim sDebugFolderName As String = gHomeseerPath & slash & "html" & slash & PLUGIN_NAME
            Dim sSourceDebug As String = gDataPath & PLUGIN_DEBUG & ".txt"
            If Not File.Exists(sSourceDebug) Then
                Return False
            End If

            Dim sFolderName As String = sDebugFolderName & slash & PLUGIN_DEBUG
            If Not Directory.Exists(sFolderName) Then Directory.CreateDirectory(sFolderName)

            Dim sDestDebug As String = sFolderName & slash & PLUGIN_DEBUG & ".txt"
            ' Clears any leftover copy, since File.Copy below does not overwrite.
            If File.Exists(sDestDebug) Then File.Delete(sDestDebug)

            File.Copy(sSourceDebug, sFolderName & slash & PLUGIN_DEBUG & ".txt")
            CompressDirectory(sFolderName, sDebugFolderName)
            ' Only the zip stays in the html folder; the plain-text copy is removed once
            ' compressed.
            If File.Exists(sDestDebug) Then File.Delete(sDestDebug)
            Return True

        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "CompressDebugFile", ex)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Recursive byte count that uses the module-level iDepth to know which level it is on. At
    ''' depth 1 (the folder TrimBackup passes) it counts no loose files, only dated subfolders, and
    ''' records each one in dirInfoDictionary. iDepth must be 0 when called from outside.
    ''' </summary>
    Public Function DirSize(ByVal d As DirectoryInfo) As Long

        Dim Size As Long = 0
        iDepth += 1
        Try

            ' Loose files are counted from depth 2 down, i.e. everything inside the dated folders
            ' and their subfolders.
            If iDepth > 1 Then
                Dim fis As FileInfo() = d.GetFiles()
                If fis IsNot Nothing Then
                    For Each fi In fis
                        Size += fi.Length
                    Next
                End If
            End If

            Dim dis As DirectoryInfo() = d.GetDirectories()
            Dim SizeSubdir As Long = 0
            For Each di In dis
                If iDepth = 1 Then
                    Dim aName As String() = di.Name.Split("-"c)

                    ' Only names with exactly three numeric parts split on "-" count, matching the
                    ' folder names BackupFiles creates; other top-level folders are skipped
                    ' entirely.
                    If aName.Length = 3 AndAlso IsNumeric(aName(0)) AndAlso IsNumeric(aName(1)) AndAlso IsNumeric(aName(2)) Then
                        Dim iDateDirSize As Long = DirSize(di)
                        SizeSubdir += iDateDirSize
                        ' DateSerial builds the date from the name, not from the file system, so
                        ' copying or touching a folder does not change its trim order.
                        Dim createTime As DateTime = DateSerial(CInt(aName(0)), CInt(aName(1)), CInt(aName(2)))
                        Dim oDirInfo As New DirInfo
                        oDirInfo.size = iDateDirSize
                        oDirInfo.createDate = createTime
                        oDirInfo.fileName = di.FullName
                        ' Add throws if the same full path is already present, which is why
                        ' TrimBackup resets the dictionary first.
                        dirInfoDictionary.Add(di.FullName, oDirInfo)
                    End If
                Else
                    SizeSubdir += DirSize(di)
                End If
            Next
            Size += SizeSubdir

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BackupTrim", ex)
        End Try

        ' The decrement sits after the Catch so the depth counter stays balanced even when a
        ' folder cannot be read. The size gathered before the failure is still returned.
        iDepth -= 1
        Return Size
    End Function

    ''' <summary>
    ''' Recursively copies a folder tree into staging, returning True if any file was copied at any
    ''' level. The destination folder is only created once a file qualifies, so empty or unchanged
    ''' trees leave nothing behind.
    ''' </summary>
    Private Function CopyDirectory(sourcePath As String, sDestFolder As String) As Boolean
        Dim bResponse As Boolean = False

        Try

            ' Day count since a fixed start date modulo gBackupModulo picks full-copy days. With a
            ' modulo of 7, every seventh day copies everything. A modulo of 0 raises a
            ' divide-by-zero that the Catch turns into a False result.
            Dim backupMod As Integer = DateDiff(DateInterval.Day, New DateTime(2023, 1, 1), Now(), vbSunday, vbFirstJan1) Mod gBackupModulo

            Dim copyOtherDays As Boolean = backupMod = 0
            Dim dToday As Date = DateSerial(Now.Year, Now.Month, Now.Day)
            Dim dYesterday As DateTime = DateAdd(DateInterval.Day, -1, dToday)

            For Each sFile As String In Directory.GetFiles(sourcePath)

                Dim sDestFile As String = Path.Combine(sDestFolder, Path.GetFileName(sFile))
                ' On other days a file is skipped only if both its last-write and creation times
                ' are before yesterday's midnight. A file touched at any time yesterday or today
                ' is still copied.
                If (copyOtherDays = False AndAlso File.GetLastWriteTime(sFile) < dYesterday) AndAlso File.GetCreationTime(sFile) < dYesterday Then
                    'Only copy on right schedule
                Else

                    ' The folder check runs until the first copy at this level; after that the
                    ' folder is known to exist.
                    If bResponse = False Then
                        If Not Directory.Exists(sDestFolder) Then Directory.CreateDirectory(sDestFolder)
                    End If
                    gBackupUnderway = True
                    File.Copy(sFile, sDestFile)
                    gBackupUnderway = False

                    bResponse = True
                End If

            Next

            For Each sSubFolder As String In Directory.GetDirectories(sourcePath)
                Dim sDestSubFolder As String = Path.Combine(sDestFolder, Path.GetFileName(sSubFolder))
                ' Or is evaluated after the call, so subfolders are always copied even when
                ' bResponse is already True.
                bResponse = CopyDirectory(sSubFolder, sDestSubFolder) Or bResponse
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Failure trying to make backup", ex)
            gBackupUnderway = False
        End Try
        Return bResponse

    End Function

    ''' <summary>
    ''' Builds one status line per MQTT client, joined by BREAK, and updates the shared
    ''' online/offline arrays as a side effect. The arrays must be at least as long as oMQTTClient.
    ''' </summary>
    Public Function ConnectTime() As String
        Dim Index As Integer
        Try
            Dim sb As New StringBuilder

            For Index = 0 To oMQTTClient.Length - 1
                If Index <> 0 Then sb.Append(BREAK)
                Dim sOutput As String = ""
                ' An empty broker name for a slot marks the internal broker.
                If gMQTTBroker(Index) = "" Then
                    sOutput = "Internal Broker:"
                Else
                    sOutput = gMQTTBroker(Index) & ":"
                End If

                If oMQTTClient(Index) Is Nothing Then
                    sOutput &= "Client Null"
                    gOnline(Index) = False

                    ' Offline time is stamped only on the first check that finds the client down,
                    ' so later calls keep measuring from that moment until it reconnects.
                    If Not gOffline(Index) Then
                        gOfflineTime(Index) = Now
                        gOffline(Index) = True
                    End If
                Else
                    If Not oMQTTClient(Index).isConnected Then
                        sOutput &= "Client Disconnected"
                        gOnline(Index) = False

                        If Not gOffline(Index) Then
                            gOfflineTime(Index) = Now
                            gOffline(Index) = True
                        End If
                    Else
                        gOffline(Index) = False
                        gOnline(Index) = True
                    End If
                End If

                Dim onlineTime As DateTime = gOnlineTime(Index)

                With sb
                    If Not gOnline(Index) Then
                        .Append(DISABLEICON)
                        .Append(sOutput)
                        .Append(" Last Online @ ")
                        ' A fixed sentinel value in gOnlineTime marks a client that has never
                        ' connected.
                        If gOnlineTime(Index) = #1/1/1900# Then
                            .Append("Never")
                        Else
                            .Append(gOnlineTime(Index).ToString(DATETIMEFORMAT))
                        End If
                    Else
                        .Append(ENABLEICON)
                        .Append(sOutput)
                        .Append("Online @ " & gOnlineTime(Index).ToString(DATETIMEFORMAT))
                        onlineTime = gOnlineTime(Index)
                    End If
                    If gOffline(Index) Then onlineTime = gOfflineTime(Index)
                    .Append(" for ")
                    .Append(SecondsToTime(DateDiff(DateInterval.Second, onlineTime, Now)))
                End With
            Next
            Dim outPut As String = sb.ToString
            sb = Nothing
            Return outPut
        Catch ex As Exception
            ' Index is declared outside the Try so the log can say whether the failing slot's
            ' client existed. The exception text is returned in place of the status.
            hsWritelogEx(PLUGIN_NAME, "ConnectTime " & (oMQTTClient(Index) IsNot Nothing).ToString, ex)
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Splits seconds into days, hours, minutes and seconds by repeated truncating division. For
    ''' example, 90061 gives 1 day, 1 hour, 1 minute, 1 second. Units take an "s" unless the count
    ''' is exactly 1, and parts are joined with NBSP so the text does not wrap.
    ''' </summary>
    Private Function SecondsToTime(iSecond As Long) As String
        Dim LoadTimeRemaining As Decimal = CDec(iSecond)
        Dim LoadTimeDay As Decimal = Decimal.Truncate(LoadTimeRemaining / 86400)
        LoadTimeRemaining = LoadTimeRemaining - (LoadTimeDay * 86400)
        Dim LoadTimeHour As Decimal = Decimal.Truncate(LoadTimeRemaining / 3600)
        LoadTimeRemaining = LoadTimeRemaining - (LoadTimeHour * 3600)
        Dim LoadTimeMinute As Decimal = Decimal.Truncate(LoadTimeRemaining / 60)
        LoadTimeRemaining = LoadTimeRemaining - (LoadTimeMinute * 60)
        Dim LoadTimeSecond As Decimal = LoadTimeRemaining
        Dim LoadTime As New System.Text.StringBuilder
        With LoadTime
            .Append(LoadTimeDay.ToString)
            .Append(NBSP)
            .Append("Day")
            If LoadTimeDay <> 1 Then .Append("s")
            .Append(NBSP)
            .Append(LoadTimeHour.ToString)
            .Append(NBSP)
            .Append(NBSP)
            .Append("Hour")
            If LoadTimeHour <> 1 Then .Append("s")
            .Append(NBSP)
            .Append(LoadTimeMinute.ToString)
            .Append(NBSP)
            .Append("Min")
            If LoadTimeMinute <> 1 Then .Append("s")
            .Append(NBSP)
            .Append(LoadTimeSecond.ToString)
            .Append(NBSP)
            .Append("Sec")
            If LoadTimeSecond <> 1 Then .Append("s")
        End With
        Return LoadTime.ToString
    End Function


    ''' <summary>
    ''' TLS callback for broker connections that accepts in this order: no policy errors; on Linux,
    ''' chain errors as the only error; a first chain status of UntrustedRoot. Anything else is
    ''' logged and rejected.
    ''' </summary>
    Public Function ValidateBrokerCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate2,
                                            chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                            sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        'This is my "Special" code for dealing with connecting to a CloudMQTT Server
        hsWritelog(PLUGIN_DEBUG, "Inside ValidateBrokerCert")
        Try
            hsWritelog(PLUGIN_DEBUG, "Calling SSLPolicyErrors")
            hsWritelog(PLUGIN_DEBUG, "SSLPolicyError = " & sslPolicyErrors.ToString)
            hsWritelog(PLUGIN_DEBUG, "Broker Cert= " & certificate.ToString)

            'Check for None first
            If sslPolicyErrors = Net.Security.SslPolicyErrors.None Then
                'We are A-OK to Connect!
                hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert: Validate Broker Cert was Successful")
                ' Returns immediately so the Linux and self-signed checks below never run for a
                ' clean certificate.
                Return True
            End If

            'If we are here, then we need to check our errors...if we want to proceed anyway.
            'On Linux... this check is generating false positives because it try's to do revocation but fails
            'For this reason, I can not check for Broken Chain...which is partially fine because we are Validating them
            If gLinux AndAlso sslPolicyErrors = Net.Security.SslPolicyErrors.RemoteCertificateChainErrors Then
                'Check for a linux chain problem....since they are unreliable on mono
                hsWritelog(PLUGIN_DEBUG, "Using Linux validation check")
                ' Equality rather than a flag test means chain errors combined with any other
                ' error, such as a name mismatch, do not pass here.
                Return True
            End If

            'If we are on Windows here, check for what errors we will allow to connect anyway.
            'In this case...we will allow Chain errors as long as they are from Untrusted Root (Self-Signed)
            If chain.ChainStatus(0).Status = System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.UntrustedRoot Then
                'We found a Self Signed Cert. We will go ahead and allow this cert connection
                hsWritelog(PLUGIN_NAME, "Found a Self-Signed Cert (OK)")
                ' Only the first chain status element is checked. An empty status array throws,
                ' and the Catch then rejects the certificate.
                Return True
            End If

            'Now, we have checked for what we will allow. We should be denying if not.
            'We ONLY Allow Untrusted Root (Self-Signed Certs) for now.
            hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert FAILED!")
            hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert: Cert error = " & sslPolicyErrors.ToString)
            hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert: Broker Cert = " & certificate.ToString)
        Catch ex As Exception
            Dim sError As String
            If ex.InnerException Is Nothing Then
                sError = ""
            Else
                sError = ":" & ex.InnerException.ToString
            End If
            hsWritelog(PLUGIN_NAME, "ValidateBrokerCert Error. " & ex.ToString & sError)
        End Try
        ' Every path that does not return True above, including exceptions, ends here with a
        ' rejection.
        Return False
    End Function

    'THIS IS WHERE WE DO OUR BUSINESS!!!
    Public Function ProcessReceivedMessage(oEventArg As ReceiveQueueArgs) As Long

        ' Starts as a fresh report, but a failed TryGetValue below sets it to Nothing. That is why
        ' the history check at the end tests for Nothing.
        Dim oMqttReport As New MqttReport
        Dim bValue As Boolean = False
        Dim sTopic As String = oEventArg.EventArg.Topic
        ' Elapsed milliseconds of the whole handling are the return value.
        Dim sw As Stopwatch = Stopwatch.StartNew()

        Dim sPayload As String
        If oEventArg.EventArg.Payload IsNot Nothing Then
            ' Payload bytes are always decoded as UTF-8 here; a missing payload becomes an empty
            ' string.
            sPayload = Encoding.UTF8.GetString(oEventArg.EventArg.Payload)
        Else
            sPayload = ""
        End If

        Dim aDeviceFeaturePlugin(0) As Integer
        ' ExpressDictionary maps a topic to an array whose element 0 is the device ref and element
        ' 1 the report type. Topics not in it go to the beacon or generic handler at the bottom.
        If ExpressDictionary.TryGetValue(sTopic, aDeviceFeaturePlugin) Then
            'Route JSON messages to ExpressProcessMessage
            If gExpressJSON AndAlso (sPayload.StartsWith("{") OrElse sPayload.StartsWith(" {")) Then
                ' The constructor does the handling; the object is not kept. The JSON check
                ' accepts a payload starting with "{" or with one space then "{".
                Dim oExpress As New ExpressProcessMessage(oEventArg.EventArg, aDeviceFeaturePlugin, oEventArg.Broker)
            Else
                Dim iDeviceRef As Integer = aDeviceFeaturePlugin(0)
                Dim iReportType As Integer = aDeviceFeaturePlugin(1)
                Dim sLastStatus As String = ""
                Dim sNewStatus As String = ""

                ' Report type 0 reads the last status from MQTTSendDictionary by device ref. Other
                ' types read MQTTReceiveDictionary by topic.
                If iReportType = 0 Then
                    'There is a hack to allow plugin to not optionally use MQTT focused reporting.
                    'If we make it here, we will update the Status/Sensor value without regards to most other things.
                    'Everything else ABOUT the device is being handled elsewhere now, but not the Update of its Status/Sensor value.

                    'use Status from MQTTSend Dictionary when possible
                    If gExpressExpressions OrElse gExpressType Then
                        If MQTTSendDictionary.TryGetValue(iDeviceRef, oMqttReport) Then
                            bValue = True
                            sLastStatus = oMqttReport.Payload
                        End If
                    End If

                    If gExpressExpressions AndAlso bValue Then
                        Dim aRegEx As String() = oMqttReport.Regex
                        sPayload = ApplyRegEx(aRegEx, sPayload)
                    End If
                    ' CAPIControl gets both the raw text and its numeric form; element 0 of the
                    ' returned array is False when no matching control was found.
                    Dim aState As Boolean() = CAPIControl(iDeviceRef, sPayload, InternationalDecimal(sPayload))
                    sNewStatus = sPayload
                    If Not aState(0) Then hsWritelog(PLUGIN_NAME, "Unable to find CAPI control " & sPayload & " for device " & iDeviceRef.ToString)

                    'Do NOT handle any of this other stuff that has anything to do with updating anything on the device, except for the Status/Sensor Value, 
                    'because plugins usually have very specific "functions" and talking to MQTT topics is not usually part of that function, so we don't care here.
                    If gExpressType AndAlso bValue Then
                        ' The stored payload is the one after the regex step above, so the next
                        ' message compares against the cleaned value.
                        oMqttReport.Payload = sPayload
                        oMqttReport.LastDate = Now
                        oMqttReport.Broker = oEventArg.Broker
                        'Store as the NEW Status
                    End If
                Else
                    'use status from MQTTReceive Dictionary when possible
                    If gExpressExpressions OrElse gExpressType Then
                        If MQTTReceiveDictionary.TryGetValue(sTopic, oMqttReport) Then
                            bValue = True
                            sLastStatus = oMqttReport.Payload
                        End If
                    End If

                    'Check to see if we did or Not find the LastStatus value AND Set the HS.status by status field
                    If bValue = False Then
                        If IsNumeric(sPayload) Then
                            hs.UpdateFeatureValueByRef(iDeviceRef, CDbl(sPayload))
                        Else
                            hs.UpdateFeatureValueStringByRef(iDeviceRef, sPayload)
                        End If
                        sNewStatus = sPayload
                    Else
                        'The only reason to do the next line is to "clean up" the payload for incoming receives to only what was wanted.
                        oMqttReport.Payload = sPayload
                        ' The report keeps the payload as received, before ApplyRegEx runs on the
                        ' next lines, along with when and from which broker it came.
                        oMqttReport.LastDate = Now
                        oMqttReport.Broker = oEventArg.Broker

                        If gExpressExpressions Then
                            Dim aRegEx As String() = oMqttReport.Regex
                            sPayload = ApplyRegEx(aRegEx, sPayload)
                        End If

                        ' Numeric status types take the numeric path; Button, Toggle, List, colors
                        ' and other types fall to the Else below.
                        If oMqttReport.StatusType = StatusTypes.Number OrElse oMqttReport.StatusType = StatusTypes.NumberChange OrElse oMqttReport.StatusType = StatusTypes.Slider OrElse oMqttReport.StatusType = StatusTypes.Ramp Then
                            If gExpressExpressions Then
                                Dim oTransform As Transform = oMqttReport.Transform
                                If oTransform.Expression <> "" Then
                                    Dim iResponse As Double
                                    'strip out the "," from the sPayload if the sPayload can be reduced down to a numeric
                                    Dim spTest As String
                                    ' Payloads that are numeric once dots and commas are removed
                                    ' get commas turned into dots, e.g. "12,5" becomes "12.5"
                                    ' before substitution into the expression.
                                    If IsNumeric(Replace(Replace(sPayload, ".", ""), ",", "")) Then
                                        spTest = sPayload.Replace(",", ".")
                                    Else
                                        spTest = sPayload
                                    End If

                                    Dim sResponse As String
                                    Try
                                        ' The expression is uppercased before "$$PAYLOAD:" is
                                        ' replaced, so the marker is found whatever its case in
                                        ' the setting. Any failure while expanding or evaluating
                                        ' leaves an empty response.
                                        sResponse = ApplyExpression(ExpandedPayload(Replace(oTransform.Expression.ToUpper, "$$PAYLOAD:", spTest), oMqttReport, "", 0, "")).ToString
                                    Catch ex As Exception
                                        sResponse = ""
                                    End Try

                                    ' A non-numeric or empty result sets the feature to 0 rather
                                    ' than skipping the update.
                                    If sResponse <> "" AndAlso IsNumeric(Replace(Replace(sResponse, ",", ""), ".", "")) Then
                                        ' Dots are swapped for gDecimal before CDbl so the parse
                                        ' follows the locale's decimal separator, e.g. "3.5"
                                        ' becomes "3,5" where that is the separator.
                                        iResponse = CDbl(sResponse.Replace(".", gDecimal))
                                    Else
                                        iResponse = 0
                                    End If

                                    hs.UpdateFeatureValueByRef(iDeviceRef, iResponse)
                                    sNewStatus = iResponse.ToString
                                ElseIf IsNumeric(sPayload) Then
                                    'If sLastStatus=Nothing set sLastStatus = sPayload so we can force the GUI value to populate at least on the client side
                                    If oMqttReport.StatusType = StatusTypes.Number OrElse sLastStatus <> sPayload Then
                                        ' Number type always updates; NumberChange, Slider and
                                        ' Ramp update only when the payload differs from the
                                        ' stored last status.
                                        hs.UpdateFeatureValueByRef(iDeviceRef, CDbl(sPayload))
                                        sNewStatus = sPayload
                                    End If
                                End If
                            Else
                                'If sLastStatus=Nothing set sLastStatus = sPayload so we can force the GUI value to populate at least on the client side
                                If IsNumeric(sPayload) Then
                                    ' Same rule as the expression-less branch above: only Number
                                    ' updates on every message, while the other numeric types
                                    ' update only when the payload changes.
                                    If oMqttReport.StatusType = StatusTypes.Number OrElse sLastStatus <> sPayload Then
                                        hs.UpdateFeatureValueByRef(iDeviceRef, CDbl(sPayload))
                                        sNewStatus = sPayload
                                    End If
                                End If
                            End If

                        Else
                            'everything else
                            If gExpressType Then
                                Select Case CType(oMqttReport.StatusType, StatusTypes)
                                    Case StatusTypes.Button, StatusTypes.Toggle, StatusTypes.List
                                        'known numeric types
                                        Dim HSValue As Double = oMqttReport.VGPValue(sPayload).HSValue
                                        'I dont see a reason to update the string here...
                                        hs.UpdateFeatureValueByRef(iDeviceRef, HSValue)
                                        ' Button, Toggle and List map the payload text to a value
                                        ' through the report's VGPValue lookup.
                                        sNewStatus = HSValue.ToString
                                    Case StatusTypes.ColorPicker, StatusTypes.ColorXY, StatusTypes.RGBW
                                        'interpret the Payload as Hex values, for red, green, and blue. Convert from RGB to Device value
                                        If sPayload.Length >= 6 Then
                                            ' Only the last six characters are read as RRGGBB, so
                                            ' a leading "#" or other prefix is ignored. For
                                            ' example, "#FF8000" gives 255<<16 + 128<<8 + 0 =
                                            ' 16744448.
                                            Dim sRGB As String = sPayload.Substring(sPayload.Length - 6, 6)
                                            Try
                                                Dim RedA As Integer = Convert.ToInt32(sRGB.Substring(0, 2), 16)
                                                Dim GreenA As Integer = Convert.ToInt32(sRGB.Substring(2, 2), 16)
                                                Dim BlueA As Integer = Convert.ToInt32(sRGB.Substring(4, 2), 16)
                                                Dim ColorA As Integer = (RedA << 16) + (GreenA << 8) + (BlueA)
                                                hs.UpdateFeatureValueByRef(iDeviceRef, ColorA)
                                                sNewStatus = ColorA.ToString
                                            Catch ex As Exception
                                                ' Invalid hex leaves the feature unchanged and only
                                                ' logs.
                                                hsWritelogEx(PLUGIN_DEBUG, "ExpressValueString RGB " & sPayload, ex)
                                            End Try
                                        End If
                                    ' Types with no numeric mapping store the payload as the
                                    ' feature's string.
                                    Case Else
                                        hs.UpdateFeatureValueStringByRef(iDeviceRef, sPayload)
                                        sNewStatus = sPayload
                                End Select
                            Else
                                hs.UpdateFeatureValueStringByRef(iDeviceRef, sPayload)
                                sNewStatus = sPayload
                            End If
                        End If
                    End If
                End If

                ' Trigger handling runs for every non-JSON routed message whichever status branch
                ' ran. Each registered script whose topic pattern matches gets the topic and the
                ' final payload.
                If gExpressTriggers Then
                    For Each oScriptsClass As ReceivedScriptsClass In ReceivedScripts
                        If IsMatch(sTopic, oScriptsClass.Topic) Then
                            hsWritelog(PLUGIN_DEBUG, "Running callback script " & oScriptsClass.Name & "(" & oScriptsClass.Name & ")")
                            hs.RunScriptFunc(oScriptsClass.Name, oScriptsClass.Func, {sTopic, sPayload}, False, True)

                        End If
                    Next

                    ActOnMessageForTrigger(sTopic, sPayload)
                End If

                'log History?  iDevice / sMessage / LastStatus / NewStatus
                If oMqttReport IsNot Nothing AndAlso oMqttReport.History AndAlso gLogCheckedHistory AndAlso sPayload <> sLastStatus Then
                    ' History is logged only when the payload differs from the stored last status.
                    ' A lookup that found nothing has a Nothing report and never logs.
                    hsWritelog(PLUGIN_NAME, "Device " & iDeviceRef.ToString & " set to " & sNewStatus & " when " & sTopic & " payload changed from " & sLastStatus & " to " & sPayload)
                End If
            End If
        Else
            ' Unrouted topics of exactly 24 characters starting with "Beacon" are treated as BLE
            ' advertisements, and the payload is the signal strength.
            If sTopic.Length = 24 AndAlso sTopic.StartsWith("Beacon") AndAlso oBLECommon IsNot Nothing Then

                Dim iRSSI As Integer
                If IsNumeric(sPayload) Then
                    iRSSI = CInt(sPayload)
                Else
                    ' A non-numeric payload is passed on as -125 instead of being dropped.
                    iRSSI = -125
                End If
                oBLECommon.AdvertisementReceived(sTopic, iRSSI)
            Else
                ' All other unrouted topics are handled by the ProcessMessage constructor; the
                ' object is not kept.
                Dim oProcessMessage As New ProcessMessage(oEventArg.EventArg, oEventArg.Broker)
            End If

        End If

        sw.Stop()
        Return sw.ElapsedMilliseconds
    End Function

End Module
