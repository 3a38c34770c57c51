' Runs an external status command on a background loop, turns its "key: value" output lines into
' one flat JSON object and publishes it through SendMQTTInternal on the apcaccess/status topic.
' The constructor hooks the timer's Elapsed event and starts polling when a command path and a
' positive interval are set. Outside Linux, ReadConsole starts a 10-second one-shot timer before
' reading the child's output. If the read runs longer, APSCommandTerminate kills the process
' through the id stored in APSpid, so ReadToEnd can return.
Imports System.IO
Public Class CommandTerminal
    ''' <summary>
    ''' One-shot watchdog whose Elapsed event runs APSCommandTerminate on a pool thread.
    ''' </summary>
    Dim APSCommandTimer As System.Timers.Timer = New System.Timers.Timer()
    ''' <summary>
    ''' Id of the running child process, or 0 when there is none; ReadConsole writes it and the
    ''' timer callback reads it from another thread.
    ''' </summary>
    Dim APSpid As Integer

    Public Sub New()
        AddHandler APSCommandTimer.Elapsed, AddressOf APSCommandTerminate
        ActivateAPSCommand()
    End Sub

    Public Sub ActivateAPSCommand()
        If gAPSCommandPath <> "" Then
            If gAPSCommandInterval > 0 Then
                StartAPSCommandThread()
            End If
        End If
    End Sub
    Sub StartAPSCommandThread()
        APSCommandTimer.Interval = 10000
        APSCommandTimer.AutoReset = False
        APSCommandTimer.Enabled = False

        ' Each call queues a further poll loop on the thread pool.
        System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf APSCommandPoll))
    End Sub

    Private Sub APSCommandPoll()
        ' The settings are checked again on each pass, so clearing the path or setting the
        ' interval to 0 stops polling after the current sleep; the interval is in milliseconds.
        Do While Not gShutdown AndAlso gAPSCommandPath <> "" AndAlso gAPSCommandInterval > 0
            ReadAPC()
            System.Threading.Thread.Sleep(gAPSCommandInterval)
        Loop
    End Sub

    Private Sub ReadAPC()
        Dim APC As String = ReadConsole(gAPSCommandPath, "status")
        hsCommon.hsWritelog("branelorMQTT Debug", "APC Case 1 " & APC)
        ' Empty output, which includes a failed start, publishes nothing.
        If APC <> "" Then
            Dim APCLines As String() = APC.Replace(vbCr, "").Split(vbLf)
            Dim sb As Text.StringBuilder = New Text.StringBuilder
            sb.Append("{")
            Dim firstJson As Boolean = True
            For Each APCLine As String In APCLines
                ' InStr is 1-based and only the first colon splits: for "LINEV : 230.0 Volts",
                ' I=7, the key is "LINEV" and the value is "230.0 Volts"; lines without a colon
                ' are skipped.
                Dim I As Integer = InStr(APCLine, ":")
                If I > 0 Then
                    If firstJson = True Then
                        firstJson = False
                    Else
                        sb.Append(",")
                    End If
                    sb.Append("""")
                    sb.Append(APCLine.Substring(0, I - 1).Trim)
                    sb.Append("""")
                    sb.Append(":")
                    sb.Append("""")
                    sb.Append(APCLine.Substring(I).Trim)
                    sb.Append("""")
                End If
            Next
            sb.Append("}")
            Dim topic As String
            topic = "apcaccess/status"
            SendMQTTInternal(topic, sb.ToString)
        End If
    End Sub

    Public Function ReadConsole(programName As String, args As String) As String
        Dim output As String = ""
        ' On Linux the program runs through sudo mono from the plugin's bin folder, with no
        ' watchdog.
        If gLinux = True Then
            Try
                Dim startInfo As New ProcessStartInfo()
                startInfo.FileName = "sudo"
                startInfo.Arguments = "mono " & gHomeseerPath & slash & "bin" & slash & PLUGIN_NAME & slash & programName & " " & args
                startInfo.UseShellExecute = False
                startInfo.CreateNoWindow = True
                startInfo.RedirectStandardOutput = True
                output = Process.Start(startInfo).StandardOutput.ReadToEnd
            Catch ex As Exception
                hsCommon.hsWritelogEx("branelorMQTT Debug", "StartProcess", ex)
            End Try
        Else
            Try
                Dim startInfo As New ProcessStartInfo() With {
                    .FileName = programName,
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .Arguments = args,
                    .RedirectStandardOutput = True
                }

                ' The timer starts before the process does, so even a hung start or read is
                ' covered by the 10-second limit.
                APSCommandTimer.Start()
                Dim proc As Process = System.Diagnostics.Process.Start(startInfo)
                APSpid = proc.Id
                Dim outer As StreamReader = proc.StandardOutput
                output = outer.ReadToEnd
            Catch ex As Exception
                hsCommon.hsWritelogEx("branelorMQTT Debug", "CommandTerminal StartProcess", ex)
            End Try
        End If
        ' Runs on every path, including failures, so a late Elapsed sees 0 and kills nothing.
        APSpid = 0
        APSCommandTimer.Stop()
        Return output
    End Function

    Private Sub APSCommandTerminate()
        If APSpid <> 0 Then
            Try
                ' Exceptions are swallowed, such as when the process has already exited.
                Dim myProc As Process = Process.GetProcessById(APSpid)
                myProc.Kill()
                myProc.WaitForExit()
            Catch
            End Try
        End If
    End Sub
End Class
