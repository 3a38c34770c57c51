' Measures the CPU use of this process and of a set of monitored processes once a minute, and
' reports the figures to HomeSeer and over MQTT. SetupCpuTimer records a baseline, starts a
' 60-second repeating timer and builds PluginList from the HS*.exe programs in the application
' folder plus the names in gArrExtraProcess. Each Elapsed tick computes this process's own
' percentage, pushes it to a statistics report and feature, and then calls GetPluginCpuUse.
' GetPluginCpuUse compares each monitored process's processor time with the value stored in
' PluginList at the previous call, so consecutive calls share that state, and the percentage
' assumes about 60 seconds between calls. On Linux it scans every process and resolves mono-hosted
' programs from their /proc command line, and on Windows it looks each entry up by process name;
' either way it returns a JSON-like string with a CPU map and one nested map per enabled resource.
Imports System.Text
Imports System.Timers

Module CPU

    ''' <summary>
    ''' Raises Elapsed, which CpuTimer_Elapsed handles through its Handles clause; no
    ''' SynchronizingObject is set here, so as a System.Timers.Timer its ticks run on thread-pool
    ''' threads.
    ''' </summary>
    Public WithEvents CpuTimer As New Timers.Timer

    ''' <summary>
    ''' Cache from a Linux process id to the program name read from its /proc cmdline. It is
    ''' consulted only for processes whose name starts with mono, and the cat call is skipped for an
    ''' id whose cached name is in PluginList; an entry is replaced when the same id is resolved
    ''' again.
    ''' </summary>
    Private IdToName As New Generic.Dictionary(Of Integer, String)

    ''' <summary>
    ''' Case-insensitive map keyed by plugin name; only its keys are read here, to add output
    ''' entries for names that have no HSPI_ key in PluginList.
    ''' </summary>
    Public PluginIndex As New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    Public PluginActionList As New Generic.Dictionary(Of Integer, PluginAction)
    ''' <summary>
    ''' Id handed to the PluginAction created in SetupCpuTimer.
    ''' </summary>
    Public gPluginActionId As Integer = 0
    ''' <summary>
    ''' Logical processor count, read once; every percentage here is divided by it, so 100 means all
    ''' cores were busy for the whole interval.
    ''' </summary>
    Public gProcessorCount As Integer = System.Environment.ProcessorCount

    ''' <summary>
    ''' Set by the Windows branch of GetPluginCpuUse: True when no HS4 process is found and
    ''' HomeSeerService is searched instead, False when HS4 is found.
    ''' </summary>
    Public gHSService As Boolean = False


    ''' <summary>
    ''' Must run before the first tick, because it sets the gCpuUsage baseline and fills PluginList,
    ''' and CpuTimer_Elapsed and GetPluginCpuUse both read these. Calling it again stops and
    ''' restarts the timer and rebuilds the list.
    ''' </summary>
    Public Sub SetupCpuTimer()

        ' Baseline for the first tick; without it the first reading would cover all user processor
        ' time since this process started.
        gCpuUsage = System.Diagnostics.Process.GetCurrentProcess.UserProcessorTime

        With CpuTimer
            .Stop()
            ' 60,000 ms. The 0.6 divisor in the percentage formulas is this interval in seconds
            ' divided by 100, so a change to one needs the same change to the other.
            .Interval = 60 * 1000

            .AutoReset = True
            .Start()
        End With

        ' Built after the timer starts; the first tick is 60 seconds away, so the list is filled
        ' before any tick reads it.
        GetPluginList()

        Dim ActionHS As New PluginAction(gPluginActionId)
        ActionHS.GetHSPluginList()

    End Sub

    ''' <summary>
    ''' Rebuilds PluginList from scratch: HS*.exe programs in the application folder are keyed by
    ''' bare name, and gArrExtraProcess entries are keyed with a proc. prefix, each with zeroed
    ''' counters.
    ''' </summary>
    Private Sub GetPluginList()

        ' Determine what processes are running so we can get resource utilization
        Dim sPlugin As String = ""

        Dim dir As New IO.DirectoryInfo(hs.GetAppPath)
        Dim fi() As IO.FileInfo

        ' The pattern matches on the file name, so HSPI_Foo.exe and HS4.exe both qualify.
        fi = dir.GetFiles("HS*.exe")

        PluginList.Clear()

        For Each a As IO.FileInfo In fi

            ' Drops the four-character .exe extension, so HSPI_Foo.exe becomes HSPI_Foo.
            sPlugin = a.Name.Substring(0, a.Name.Length - 4)

            ' Excludes HSTouch in any letter case, names containing Sentry or Updater, and any
            ' name with a space.
            If sPlugin.ToUpper <> "HSTOUCH" AndAlso InStr(sPlugin, "Sentry") = 0 AndAlso InStr(sPlugin, "Updater") = 0 AndAlso InStr(sPlugin, " ") = 0 Then
                Dim ThisProcResources As New Resource
                ThisProcResources.CPU = TimeSpan.Zero
                ThisProcResources.HandleCount = 0
                ThisProcResources.NonpagedRAM = 0
                ThisProcResources.PagedRAM = 0
                ThisProcResources.ThreadCount = 0
                ThisProcResources.VirtualRAM = 0
                ' Add throws if the key is already present, which ends this loop and the rest of
                ' the setup.
                PluginList.Add(sPlugin, ThisProcResources)
            End If

        Next

        ' Reuses sPlugin as the loop variable. Empty entries are skipped, and each other name is
        ' keyed as proc.name, which the Linux scan checks first and the Windows lookup strips
        ' before searching.
        For Each sPlugin In gArrExtraProcess
            If sPlugin <> "" Then
                Dim ThisProcResources As New Resource
                ThisProcResources.CPU = TimeSpan.Zero
                ThisProcResources.HandleCount = 0
                ThisProcResources.NonpagedRAM = 0
                ThisProcResources.PagedRAM = 0
                ThisProcResources.ThreadCount = 0
                ThisProcResources.VirtualRAM = 0
                PluginList.Add("proc." & sPlugin, ThisProcResources)
            End If
        Next

        ' Initialize plugin list and Setup the PluginList dictionariy that contains the last time we mesured the CPU and other resources like RAM an threads.
        ' This is used to get percentage CPU use
        If gAnyResources Then
            ' The returned string is discarded. The call only stores each running process's
            ' current processor time in PluginList (on Linux only when CPU measurement is
            ' enabled), so the first tick yields a one-minute delta instead of lifetime use.
            GetPluginCpuUse(False)
        End If

    End Sub

    ''' <summary>
    ''' Runs every 60 seconds: it computes and publishes this process's own CPU percentage, and,
    ''' when any resource monitoring is on, it also sends the full per-process string over MQTT.
    ''' </summary>
    Private Sub CpuTimer_Elapsed(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CpuTimer.Elapsed

        ' perform work on this timer interval

        Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
        ' UserProcessorTime excludes kernel time, unlike the TotalProcessorTime read for monitored
        ' processes.
        Dim cpu As TimeSpan = proc.UserProcessorTime
        Dim diff As TimeSpan = cpu.Subtract(gCpuUsage)

        Dim iCpuUsage As Double
        ' Percent of one minute across all cores. For example, 3 seconds of CPU on 4 cores gives 3
        ' / 0.6 = 5, then 5 / 4 = 1.25, which Math.Round's default to-even rounding makes 1.2.
        iCpuUsage = diff.TotalSeconds / 0.6 / gProcessorCount
        iCpuUsage = System.Math.Round(iCpuUsage, 1)

        ' Moving the baseline forward makes the next tick measure only the following minute.
        gCpuUsage = cpu

        ' Report CPU usage to HomeSeer as a device

        Dim Report As New MqttReport

        ' The report is updated only when MQTTReceiveDictionary already holds a statistics entry
        ' under this name; entry 18 of arrStatisticsDeviceName and entry 18 of gStatusRef are used
        ' together for this value.
        If MQTTReceiveDictionary.TryGetValue("MQTT/Statistics/" & arrStatisticsDeviceName(18), Report) Then
            With Report
                ' ToString uses the current culture, so the decimal separator may be a comma here,
                ' unlike the JSON built by GetPluginCpuUse.
                .Payload = iCpuUsage.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(Report)

                ' A reference of zero or less means no feature is linked, so only the MQTT report
                ' is refreshed.
                If gStatusRef(18) > 0 Then
                    hs.UpdateFeatureValueByRef(gStatusRef(18), iCpuUsage)
                End If
            End With


        End If

        If gAnyResources Then


            ' send CPU message to MQTT
            Dim sCpu As String = GetPluginCpuUse(False)
            ' GetPluginCpuUse returns an empty string when PluginList is empty or an exception
            ' occurs, and that value is passed on as it is.
            SendMQTTInternal("HS", sCpu)

        End If

    End Sub

    ''' <summary>
    ''' Gets the percent of CPU and the other enabled resources used by each monitored process
    ''' </summary>
    ''' <returns>JSON-style string: "name":percent,... followed by a group per enabled resource</returns>
    ''' <remarks>Any processes not currently running will show -1 (not running)</remarks>
    Public Function GetPluginCpuUse(bForceCPUMesurement As Boolean) As String
        ' Each call reads the previous call's figures from PluginList and writes the new ones
        ' back, so results depend on the spacing between calls. A forced call between ticks
        ' shortens the next measured interval, while the formula still divides by a 60-second
        ' window.
        Dim CPU As TimeSpan
        Dim diff As TimeSpan

        Dim bFirst As Boolean = True
        ' Index 0 of bResource and sbResource is never used, because the CPU group uses sbCPU and
        ' bFirst instead. Each bResource(i) starts True and turns False after the group's first
        ' entry, so commas go only between entries.
        Dim bResource(gResourceEnabled.Length - 1) As Boolean
        Dim iPercent As Double

        Dim sReturn As String = ""
        Dim sDeviceName As String
        Dim RunningPlugins As New Generic.Dictionary(Of String, Integer) ' list of processes currently running, and their IDs
        Dim sbResource(gResourceEnabled.Length - 1) As System.Text.StringBuilder

        For i As Integer = 1 To gResourceEnabled.Length - 1
            sbResource(i) = New Text.StringBuilder
            bResource(i) = True
        Next

        Try
            ' With no monitored names the function returns an empty string, not {}.
            If PluginList.Count > 0 Then

                ' Processes is created empty here, so the loop below puts every PluginList key
                ' into NotStarted. On Linux, names later found and measured are filtered out
                ' through Processes; on Windows, every name is looked up.
                Dim Processes As Generic.Dictionary(Of String, Integer) =
                        New Generic.Dictionary(Of String, Integer)       ' list of processes currently running, and their IDs
                Dim NotStarted As New List(Of String)         ' list of processes not currently running

                ' list of devices without processes  
                For Each PLuginName As String In PluginList.Keys
                    If Not Processes.ContainsKey(PLuginName) Then

                        NotStarted.Add(PLuginName)
                    End If
                Next

                Dim sbCPU As New Text.StringBuilder
                With sbCPU
                    .Append("{")

                    ' Linux path: walks every running process once and matches it against
                    ' PluginList, then reports every name not recorded in Processes as not
                    ' running.
                    If gLinux Then
                        Dim ProcName As String = ""
                        Dim sKey As String = ""
                        Dim Reported As New Generic.HashSet(Of String)

                        For Each Proc As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses

                            Try
                                ProcName = Proc.ProcessName
                                sKey = "proc." & ProcName
                                Dim bResult As Boolean = False

                                ' A proc. key takes priority: the bare name is checked only when
                                ' no proc.-prefixed key matches, so bResult True means the bare
                                ' name matched.
                                Dim DefaultInList As Boolean = PluginList.ContainsKey(sKey)

                                If Not DefaultInList Then
                                    bResult = PluginList.ContainsKey(ProcName)
                                End If

                                Dim bProcessFound As Boolean = False


                                If bResult OrElse DefaultInList Then
                                    bProcessFound = True
                                ElseIf ProcName.StartsWith("mono") Then
                                    ' We could be monitoring a Unity app, or hs3pi.

                                    If IdToName.ContainsKey(Proc.Id) Then
                                        ' A program hosted by mono reports the runtime's name, so
                                        ' a cached name for this id is tried first.
                                        ProcName = IdToName(Proc.Id)
                                        sKey = "proc." & ProcName
                                    End If

                                    DefaultInList = PluginList.ContainsKey(sKey)
                                    bResult = Not DefaultInList AndAlso PluginList.ContainsKey(ProcName)
                                    bProcessFound = DefaultInList OrElse bResult

                                    ' The command line is read only when there is no cached name,
                                    ' or the cached name is not monitored.
                                    If bProcessFound = False Then

                                        Dim sConsole As String = "no response"

                                        Dim NewProccess As New Process

                                        ' The kernel exposes the command line with its arguments
                                        ' separated by NUL characters.
                                        Dim CmdLine As String = "/proc/" & Proc.Id.ToString & "/cmdline"

                                        NewProccess.StartInfo = New System.Diagnostics.ProcessStartInfo() With {
                                                .FileName = "cat",
                                                .Arguments = CmdLine,
                                                .UseShellExecute = False,
                                                .RedirectStandardOutput = True,
                                                .CreateNoWindow = True
                                            }

                                        NewProccess.Start()

                                        ' Reading to the end of the stream before WaitForExit
                                        ' keeps the child from blocking on a full output pipe.
                                        While Not (NewProccess.StandardOutput.EndOfStream)
                                            sConsole = NewProccess.StandardOutput.ReadLine ' cat out just returns one line, but we must read until the EOF
                                            Dim arrSplit() As String = sConsole.Split("/"c)

                                            If arrSplit.Length > 0 Then

                                                ' Keeps the text after the last slash, cuts it at
                                                ' the first dot and takes the last NUL-separated
                                                ' piece. For example, mono NUL
                                                ' /usr/local/HomeSeer/HSPI_Foo.exe NUL gives
                                                ' HSPI_Foo.exe NUL, then HSPI_Foo, then HSPI_Foo;
                                                ' mono NUL HSPI_Foo.exe gives mono NUL HSPI_Foo,
                                                ' then HSPI_Foo.
                                                Dim sItem As String = arrSplit(arrSplit.Length - 1)
                                                Dim arrItem() As String = sItem.Split("."c)
                                                Dim arrSubItem() As String = arrItem(0).Split(ChrW(0))

                                                ProcName = arrSubItem(arrSubItem.Length - 1)
                                                If IdToName.ContainsKey(Proc.Id) Then
                                                    IdToName.Remove(Proc.Id)
                                                End If

                                                ' Remove followed by Add keeps one entry per id and
                                                ' overwrites a stale name if the id was reused.
                                                IdToName.Add(Proc.Id, ProcName)
                                                sKey = "proc." & ProcName

                                                DefaultInList = PluginList.ContainsKey(sKey)
                                                If Not DefaultInList Then
                                                    bResult = PluginList.ContainsKey(ProcName)

                                                End If

                                                ' If several lines are read, only the last line's
                                                ' result counts.
                                                bProcessFound = DefaultInList OrElse bResult

                                            End If

                                        End While

                                        ' Waits for cat to finish and releases it before the scan
                                        ' moves on.
                                        NewProccess.WaitForExit()
                                        NewProccess.Dispose()

                                    End If

                                End If

                                ' Reported.Add returns False for a name already reported, so when
                                ' several processes share a name, only the first in GetProcesses
                                ' order is measured and listed.
                                If bProcessFound AndAlso Reported.Add(If(bResult, ProcName, sKey)) Then


                                    If bResult Then
                                        sDeviceName = ProcName
                                    Else
                                        sDeviceName = sKey
                                    End If

                                    Dim tempResource As Resource

                                    ' Add process to running processes dictionary
                                    If gResourceEnabled(0) OrElse bForceCPUMesurement Then
                                        ' Reached only with CPU reporting on or a forced call;
                                        ' otherwise Processes stays empty, and every name is later
                                        ' written as not running too.
                                        Dim ProcId As Integer
                                        Try
                                            ' TotalProcessorTime includes user and kernel time.
                                            ' Reading it can throw if the process has exited or
                                            ' access is denied; that is logged and turned into -1
                                            ' with a zero baseline.
                                            CPU = Proc.TotalProcessorTime
                                            ProcId = Proc.Id
                                        Catch ex As Exception
                                            hsCommon.hsWritelogEx("branelorMQTT Debug", "GetPluginCpuUse Unable to get stats for " & sDeviceName, ex)
                                            ProcId = -1
                                        End Try

                                        If ProcId = -1 Then
                                            If Processes.ContainsKey(ProcName) Then    ' Process completed, but remove from list
                                                Processes.Remove(ProcName)
                                            End If

                                            iPercent = -1
                                            CPU = TimeSpan.Zero
                                        Else
                                            ' Delta against the stored baseline, with the same
                                            ' formula as the timer: 30 seconds of new CPU time on
                                            ' 2 cores gives 30 / 0.6 / 2 = 25.
                                            diff = CPU.Subtract(PluginList(sDeviceName).CPU)
                                            iPercent = diff.TotalSeconds / 0.6 / gProcessorCount
                                            iPercent = System.Math.Round(iPercent, 1)

                                            ' Recording the id in Processes marks this name as
                                            ' found, which keeps it out of the not-running pass
                                            ' below.
                                            If Processes.ContainsKey(sDeviceName) Then
                                                Processes(sDeviceName) = ProcId
                                            Else
                                                Processes.Add(sDeviceName, ProcId)
                                            End If
                                        End If

                                        ' Read, change and store back; the write-back keeps the
                                        ' change even if Resource is a structure, whose indexer
                                        ' value is a copy.
                                        tempResource = PluginList(sDeviceName)
                                        tempResource.CPU = CPU
                                        PluginList(sDeviceName) = tempResource

                                        ' Add this plugin to the CPU usage percentage list
                                        If Not bFirst Then
                                            .Append(",")
                                        Else
                                            bFirst = False
                                        End If

                                        .Append("""")
                                        ' HSPI names lose their first five characters, the HSPI_
                                        ' prefix, in the output key.
                                        If ProcName.StartsWith("HSPI") Then
                                            .Append(sDeviceName.Substring(5))
                                        Else
                                            .Append(sDeviceName)
                                        End If
                                        .Append(""":")
                                        ' gDecimal is swapped for a dot so the number stays valid
                                        ' JSON under cultures that use a comma separator.
                                        .Append(iPercent.ToString.Replace(gDecimal, "."))

                                        ' CInt rounds to the nearest integer with ties to even, so
                                        ' 2.5 becomes 2; these integers feed the PluginIndex
                                        ' entries at the end.
                                        RunningPlugins.Add(ProcName, CInt(iPercent))

                                    End If

                                    ' Resource indices 1 to 5 read handle count, nonpaged memory,
                                    ' paged memory, virtual memory size and thread count; each
                                    ' enabled index adds a name:value entry to its own sbResource
                                    ' group.
                                    tempResource = PluginList(sDeviceName)
                                    For idx As Integer = 1 To gResourceEnabled.Length - 1
                                        If gResourceEnabled(idx) Then
                                            Dim iUse As Long

                                            Dim ProcId As Integer
                                            Try
                                                Select Case idx
                                                    Case 1
                                                        tempResource.HandleCount = Proc.HandleCount
                                                        iUse = tempResource.HandleCount
                                                    Case 2
                                                        tempResource.NonpagedRAM = Proc.NonpagedSystemMemorySize64
                                                        iUse = tempResource.NonpagedRAM
                                                    Case 3
                                                        tempResource.PagedRAM = Proc.PagedMemorySize64
                                                        iUse = tempResource.PagedRAM
                                                    Case 4
                                                        tempResource.ThreadCount = Proc.VirtualMemorySize64
                                                        iUse = tempResource.ThreadCount
                                                    Case 5
                                                        tempResource.ThreadCount = Proc.Threads.Count
                                                        iUse = tempResource.ThreadCount
                                                End Select

                                                ProcId = Proc.Id
                                            Catch ex As Exception
                                                hsCommon.hsWritelogEx("branelorMQTT Debug", "GetPluginCpuUse Unable to get stats for " & ProcName, ex)
                                                ProcId = -1
                                            End Try

                                            ' Add this plugin to the resource usage list
                                            If Not bResource(idx) Then
                                                sbResource(idx).Append(",")
                                            Else
                                                bResource(idx) = False
                                            End If

                                            sbResource(idx).Append("""")
                                            If sDeviceName.StartsWith("HSPI") Then
                                                sbResource(idx).Append(sDeviceName.Substring(5))
                                            Else
                                                sbResource(idx).Append(sDeviceName)
                                            End If
                                            sbResource(idx).Append(""":")
                                            sbResource(idx).Append(iUse.ToString)
                                        End If
                                    Next
                                    ' Stores the freshly read counters as this name's new state.
                                    PluginList(sDeviceName) = tempResource
                                End If
                            Catch

                            Finally
                                ' The empty Catch skips, without logging, any process that throws
                                ' anywhere above; Finally still disposes the Process object.
                                Proc.Dispose()
                            End Try

                        Next

                        ' Second Linux pass: every name not recorded in Processes is written as
                        ' not running, with -1 in the CPU group and 0 in each resource group. Its
                        ' stored counters are reset, so a restarted process is measured from zero.
                        For Each sItem As String In NotStarted
                            If Not Processes.ContainsKey(sItem) Then
                                Dim tempResource As Resource = PluginList(sItem)

                                ' Index 0 writes to sbCPU and the others to sbResource(idx). This
                                ' loop covers every resource index whether enabled or not, but
                                ' only enabled groups are printed later.
                                For idx As Integer = 0 To gResourceEnabled.Length - 1
                                    Dim sb As System.Text.StringBuilder

                                    If idx = 0 Then
                                        sb = sbCPU
                                    Else
                                        sb = sbResource(idx)
                                    End If


                                    ' Add this plugin to the CPU usage percentage list
                                    If Not If(idx = 0, bFirst, bResource(idx)) Then
                                        sb.Append(",")
                                    ElseIf idx = 0 Then
                                        bFirst = False
                                    Else
                                        bResource(idx) = False
                                    End If

                                    sb.Append("""")
                                    If sItem.StartsWith("HSPI") Then
                                        sb.Append(sItem.Substring(5))
                                    Else
                                        sb.Append(sItem)
                                    End If
                                    sb.Append(""":")

                                    If idx = 0 Then ' CPU
                                        tempResource.CPU = TimeSpan.Zero
                                        iPercent = -1
                                        sb.Append("-1")
                                        ' The -1 stored here is the value PluginIndex entries
                                        ' inherit for a stopped process.
                                        RunningPlugins.Add(sItem, CInt(iPercent))

                                    Else ' Other resources
                                        sb.Append("0")
                                        tempResource.HandleCount = 0
                                        tempResource.NonpagedRAM = 0
                                        tempResource.PagedRAM = 0
                                        tempResource.ThreadCount = 0
                                        tempResource.ThreadCount = 0
                                    End If

                                Next


                                PluginList(sItem) = tempResource

                            End If

                        Next
                    Else ' Windows OS

                        ' Windows path: each monitored name is looked up directly by process name,
                        ' whether found or not, so each entry is written to the CPU group and to
                        ' every enabled resource group.
                        For Each PluginName As String In NotStarted

                            If Not bFirst Then
                                .Append(",")
                            Else
                                bFirst = False
                            End If

                            .Append("""")
                            If PluginName.StartsWith("HSPI") Then
                                .Append(PluginName.Substring(5))
                            Else
                                .Append(PluginName)
                            End If
                            .Append(""":")

                            iPercent = 0

                            Dim sProcess As String

                            ' proc. entries are searched without the five-character prefix; HSPI
                            ' entries are searched with their full name.
                            If PluginName.StartsWith("proc.") Then
                                sProcess = PluginName.Substring(5)
                            Else
                                sProcess = PluginName
                            End If

                            ' Only the first process returned, ProcInst(0), is measured when
                            ' several share the name.
                            Dim ProcInst() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(sProcess)

                            ' For HS4, a missing process switches the lookup to HomeSeerService,
                            ' and gHSService records which one is in use; the HS4 baseline then
                            ' tracks the service's processor time.
                            If PluginName = "HS4" Then
                                If ProcInst Is Nothing OrElse ProcInst.Length = 0 Then
                                    ' If we dont find the HS4 process we may be using the Windows Service
                                    gHSService = True
                                    ' Look for the service
                                    ProcInst = System.Diagnostics.Process.GetProcessesByName("HomeSeerService")
                                    If ProcInst Is Nothing OrElse ProcInst.Length = 0 Then
                                        hsCommon.hsWritelog(PLUGIN_NAME, "Did not find HS4 Service")
                                    End If
                                Else
                                    gHSService = False
                                End If
                            End If

                            If Not ProcInst Is Nothing AndAlso ProcInst.Length > 0 Then
                                CPU = ProcInst(0).TotalProcessorTime
                                diff = CPU.Subtract(PluginList(PluginName).CPU)
                                ' Same per-minute formula as the Linux branch; here CPU is
                                ' measured and written whatever gResourceEnabled(0) holds.
                                iPercent = diff.TotalSeconds / 0.6 / gProcessorCount
                                iPercent = System.Math.Round(iPercent, 1)

                                Dim tempResource1 As Resource = PluginList(PluginName)
                                tempResource1.CPU = CPU
                                PluginList(PluginName) = tempResource1
                            Else
                                ' Not running: the value is -1 and the baseline is reset to zero.
                                Dim rsTemp As Resource = PluginList(PluginName)
                                rsTemp.CPU = TimeSpan.Zero
                                PluginList(PluginName) = rsTemp

                                iPercent = -1
                            End If

                            .Append(iPercent.ToString.Replace(gDecimal, "."))
                            RunningPlugins.Add(PluginName, CInt(iPercent))
                            Dim tempResource As Resource = PluginList(PluginName)
                            Dim bLoop As Boolean = True
                            ' Enabled indices 1 to 5 read the same counters as on Linux, from
                            ' ProcInst(0); with no process the value is 0.
                            For idx As Integer = 1 To gResourceEnabled.Length - 1

                                If gResourceEnabled(idx) Then
                                    Dim iUse As Long

                                    Dim ProcId As Integer
                                    Try
                                        If Not ProcInst Is Nothing AndAlso ProcInst.Length > 0 Then
                                            Select Case idx
                                                Case 1
                                                    tempResource.HandleCount = ProcInst(0).HandleCount
                                                    iUse = tempResource.HandleCount
                                                Case 2
                                                    tempResource.NonpagedRAM = ProcInst(0).NonpagedSystemMemorySize64
                                                    iUse = tempResource.NonpagedRAM
                                                Case 3
                                                    tempResource.PagedRAM = ProcInst(0).PagedMemorySize64
                                                    iUse = tempResource.PagedRAM
                                                Case 4
                                                    tempResource.ThreadCount = ProcInst(0).VirtualMemorySize64
                                                    iUse = tempResource.ThreadCount
                                                Case 5
                                                    tempResource.ThreadCount = ProcInst(0).Threads.Count
                                                    iUse = tempResource.ThreadCount
                                            End Select

                                            ProcId = ProcInst(0).Id
                                        Else
                                            iUse = 0
                                        End If
                                    Catch ex As Exception
                                        hsCommon.hsWritelogEx("branelorMQTT Debug", "GetPluginCpuUse Unable to get stats for " & PluginName, ex)
                                        ProcId = -1
                                    End Try

                                    ' Add this plugin to the resource usage list
                                    If Not bResource(idx) Then
                                        sbResource(idx).Append(",")
                                    Else
                                        bResource(idx) = False
                                    End If

                                    sbResource(idx).Append("""")
                                    If PluginName.StartsWith("HSPI") Then
                                        sbResource(idx).Append(PluginName.Substring(5))
                                    Else
                                        sbResource(idx).Append(PluginName)
                                    End If
                                    sbResource(idx).Append(""":")
                                    sbResource(idx).Append(iUse.ToString)
                                End If
                            Next

                            ' Writes this name's updated counters back into PluginList.
                            PluginList(PluginName) = tempResource

                        Next

                    End If

                    ' Adds an entry for each PluginIndex name that has no HSPI_ key in PluginList.
                    ' Its value is the integer CPU figure of the first RunningPlugins key that the
                    ' name starts with, in dictionary order, or 0 when none matches; for example,
                    ' with a running key Foo at 3, an index name Foo2 gets 3.
                    For Each IName In PluginIndex.Keys
                        Dim sPlugin = "HSPI_" & IName

                        If Not PluginList.ContainsKey(sPlugin) Then
                            ' The entry is always preceded by a comma, whatever was written before
                            ' it.
                            .Append(",""")
                            .Append(IName)
                            Dim iValue As Integer = 0

                            For Each PI In RunningPlugins.Keys
                                If IName.StartsWith(PI) Then
                                    iValue = RunningPlugins(PI)
                                    Exit For
                                End If
                            Next

                            .Append(""":")
                            .Append(iValue.ToString.Replace(gDecimal, "."))
                        End If
                    Next

                    Dim bPrintFinal As Boolean

                    ' bPrintFinal decides the shape of the output. When CPU is measured, each
                    ' group follows a comma and the closing brace goes last. Otherwise the first
                    ' group has a leading comma only when earlier entries were written.
                    If gResourceEnabled(0) OrElse bForceCPUMesurement Then
                        bPrintFinal = True
                    Else
                        bPrintFinal = False
                    End If

                    Dim sFinal As String
                    If bPrintFinal Then
                        sFinal = "}"
                    Else
                        sFinal = ""
                    End If

                    ' Each enabled resource becomes a nested group, named by garrResource(idx)
                    ' with spaces removed. For example, with CPU off, resources 1 and 3 enabled
                    ' and sbCPU holding only its opening brace, group 1 gets no comma; bPrintFinal
                    ' then turns True, so group 3 does get one.
                    For idx As Integer = 1 To gResourceEnabled.Length - 1
                        If gResourceEnabled(idx) Then

                            If bPrintFinal OrElse .Length > 1 Then
                                .Append(",")
                            End If

                            .Append("""")
                            .Append(garrResource(idx).Replace(" ", ""))
                            .Append("""")
                            .Append(":")
                            .Append("{")
                            .Append(sbResource(idx).ToString)
                            .Append("}")


                            ' Once a group has been written, every later group is preceded by a
                            ' comma.
                            bPrintFinal = True

                        End If
                    Next

                    ' Both branches append a closing brace, sFinal in the first and a literal one
                    ' in the second. The result is {"name":1.2,"Group":{"name":350}} with CPU on,
                    ' and {"Group":{"name":350}} with CPU off and nothing else in sbCPU.
                    If gResourceEnabled(0) OrElse bForceCPUMesurement Then
                        .Append(sFinal)
                    Else
                        .Append("}")
                    End If

                    sReturn = .ToString
                End With ' This With is for sbCPU (the CPU only)

            End If
        Catch ex As Exception
            ' Any exception that reaches here is logged, and the function returns an empty string,
            ' because sReturn is set only after the whole string is built.
            hsCommon.hsWritelogEx("branelorMQTT Debug", "GetPluginCpuUse", ex)
        End Try

        ' Return the usage string
        Return sReturn
    End Function

End Module
