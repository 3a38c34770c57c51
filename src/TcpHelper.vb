' Finds which process is listening on a TCP port. It runs netstat, directly on Linux or through
' cmd and findstr on Windows, and reads the process ID from the matching line. On Linux the name
' comes from the same netstat line and the path from /proc. On Windows,
' GetProcessNameAndCommandLineArgs fills both through a WMI query. GetPortDetails returns a
' (Boolean, PortDetail) tuple and logs failures instead of throwing them.
Imports System.Net.NetworkInformation
Imports System.Management
Imports System.IO
Imports System.Diagnostics.Debug
Imports System.Net.Sockets
''' <summary>
''' Result record for one listening port, filled in field by field by GetPortDetails.
''' </summary>
Class PortDetail
    Public Property Port As Integer
    Public Property ProcessID As Integer
    Public Property ProcessName As String
    Public Property Path As String

    Public Overrides Function ToString() As String

        Return String.Format(" Process Name: {0} ,Process ID: {1} ,Port: {2} ," & Environment.NewLine & "Path : {3}", ProcessName, ProcessID, Port, Path)

    End Function

End Class

Class TcpHelperUtil
    Const MINIMUM_TOKEN_IN_A_LINE As Short = 5
    ''' <summary>
    ''' On Windows, netstat runs through cmd so its output can be piped into findstr.
    ''' </summary>
    Const COMMAND_EXE As String = "cmd"


    ''' <summary>
    ''' Returns (True, details) for the first listener found on the port. Returns False when nothing
    ''' matches or when any step fails, and logs the failure without throwing it.
    ''' </summary>
    Public Function GetPortDetails(ByVal port As Integer) As Tuple(Of Boolean, PortDetail)
        Dim portInfo As New PortDetail()
        Dim boolWithPortDeatils As Tuple(Of Boolean, PortDetail) = Tuple.Create(Of Boolean, PortDetail)(False, portInfo)
        Try
            hsWritelog("zalreVex Debug", "GetPortDetails " & port.ToString)
            If MqttAppModule.gLinux Then
                Dim arguments As String = String.Format("-an -o -p tcp")
                Dim commandOutput As String = ExecuteCommandAndCaptureOutput("netstat", arguments)
                If String.IsNullOrEmpty(commandOutput) Then
                    Return boolWithPortDeatils
                End If
                hsWritelog("zalreVex Debug", "PortDetails " & commandOutput)
                ' Only lines containing LISTEN whose address includes ":port " with a trailing
                ' space are used; the space keeps port 80 from matching 800.
                Dim lines() As String = commandOutput.Split(CChar(vbLf))
                For Each line As String In lines
                    If InStr(line, "LISTEN") > 0 Then
                        Dim IdxFromPort As Integer = InStr(line, ":" & port.ToString & " ")
                        If IdxFromPort = 0 Then Continue For
                        ' The PID/program column is the first "/" after the port. For example,
                        ' "LISTEN 123/app off" gives PID 123, the text between the preceding space
                        ' and the slash. It gives name app, the text between the slash and the
                        ' next space. If no space follows the slash, the name is "Unknown".
                        Dim PosOfForwardSlash As Integer = InStr(IdxFromPort, line, "/")
                        If PosOfForwardSlash = 0 Then Continue For
                        Dim PosOfBackSlash As Integer = InStrRev(line, " ", PosOfForwardSlash)
                        Dim PosOfSpace As Integer = InStr(PosOfForwardSlash, line, " ")

                        If PosOfBackSlash = 0 Then Continue For
                        Dim PID As String = line.Substring(PosOfBackSlash, PosOfForwardSlash - PosOfBackSlash - 1)
                        Dim ProcessName As String
                        If PosOfSpace = 0 Then
                            ProcessName = "Unknown"
                        Else
                            ProcessName = line.Substring(PosOfForwardSlash, PosOfSpace - PosOfForwardSlash - 1)
                        End If
                        hsWritelog("zalreVex Debug", "PID " & PID & " Process " & ProcessName)

                        portInfo.Port = port
                        ' A non-numeric PID throws here; the outer Catch logs it and the returned
                        ' flag stays False.
                        portInfo.ProcessID = Int32.Parse(PID)
                        portInfo.ProcessName = ProcessName
                        ' The process's command line stands in for the executable path WMI gives
                        ' on Windows.
                        portInfo.Path = File.ReadAllText("/proc/" & PID & "/cmdline").Replace(vbNullChar, " ")

                        boolWithPortDeatils = Tuple.Create(Of Boolean, PortDetail)(True, portInfo)
                        Exit For
                    End If
                Next
            Else

                ' findstr keeps only lines with ":port" followed later by LISTENING; the exact
                ' ":port " search below then picks the right line.
                Dim arguments As String = String.Format("/c netstat -an -o -p tcp|findstr "":{0}.*LISTENING""", port)
                Dim commandOutput As String = ExecuteCommandAndCaptureOutput(COMMAND_EXE, arguments)

                If String.IsNullOrEmpty(commandOutput) Then
                    Return boolWithPortDeatils
                End If


                Dim IdxFromPort As Integer = InStr(commandOutput, ":" & port.ToString & " ")
                If IdxFromPort = 0 Then
                    Return boolWithPortDeatils
                End If

                ' Only the first matching line is used. The PID is the text after its last space,
                ' so "... LISTENING 4321" followed by CR LF gives "4321" once the carriage return
                ' is removed.
                Dim PosOfEndOfLine As Integer = InStr(IdxFromPort, commandOutput, vbLf)
                If PosOfEndOfLine = 0 Then
                    Return boolWithPortDeatils
                End If
                Dim PosOfProcessId As Integer = InStrRev(commandOutput, " ", PosOfEndOfLine - 1)
                If PosOfProcessId = 0 Then
                    Return boolWithPortDeatils
                End If


                Dim processID As String = commandOutput.Substring(PosOfProcessId, (PosOfEndOfLine - PosOfProcessId) - 1).Replace(vbCr, "")
                Dim processIDint As Integer = 0
                ' The TryParse check returns False for a non-numeric tail without going through
                ' the exception path.
                If Int32.TryParse(processID, processIDint) = False Then
                    Return boolWithPortDeatils
                End If
                portInfo.Port = port
                portInfo.ProcessID = Int32.Parse(processID)

                Dim tupleProcessDetails As Tuple(Of String, String) = Nothing
                ' If the WMI lookup fails, the error is logged and the flag stays False, although
                ' portInfo already holds the port and PID.
                Try
                    tupleProcessDetails = GetProcessNameAndCommandLineArgs(portInfo.ProcessID)
                    portInfo.ProcessName = tupleProcessDetails.Item1
                    portInfo.Path = tupleProcessDetails.Item2
                    boolWithPortDeatils = Tuple.Create(Of Boolean, PortDetail)(True, portInfo)
                Catch ex As Exception
                    hsWritelogEx("zalreVex Debug", "GetPortDetails " & port.ToString, ex)
                End Try
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "GetPortDetails " & port.ToString, ex)

        End Try

        Return boolWithPortDeatils
    End Function

    ''' <summary>
    ''' Queries WMI Win32_Process for the name and executable path of the given process and takes
    ''' only the first row. Both strings stay empty when no process matches, and Convert.ToString
    ''' turns a null property into an empty string. Errors are rethrown after the searcher and its
    ''' results are disposed.
    ''' </summary>
    Private Function GetProcessNameAndCommandLineArgs(ByVal processID As Integer) As Tuple(Of String, String)
        Dim tupleResultData As Tuple(Of String, String) = Tuple.Create(String.Empty, String.Empty)

        Dim sQuery As String = String.Format("Select Name,ExecutablePath from Win32_Process WHERE ProcessId='{0}'", processID)
        Dim query As ObjectQuery
        Dim searcher As ManagementObjectSearcher = Nothing
        Dim entries As ManagementObjectCollection = Nothing
        Try
            query = New ObjectQuery(sQuery)
            searcher = New ManagementObjectSearcher(query)
            entries = searcher.[Get]()
            For Each item As ManagementObject In entries
                tupleResultData = Tuple.Create(Of String, String)(Convert.ToString(item("Name")), Convert.ToString(item("ExecutablePath")))
                Exit For
            Next
        Catch e As Exception
            Throw
        Finally
            If entries IsNot Nothing Then entries.Dispose()
            If searcher IsNot Nothing Then searcher.Dispose()
        End Try


        Return tupleResultData
    End Function


    ''' <summary>
    ''' Runs the command with no shell or window and returns all of its standard output. It reads
    ''' standard error after standard output, then waits up to 2 seconds for the process to exit. A
    ''' failure to start the command throws to the caller.
    ''' </summary>
    Private Function ExecuteCommandAndCaptureOutput(ByVal commandName As String, ByVal arguments As String) As String

        Dim result As String = String.Empty
        Using processInfo As New Process
        processInfo.StartInfo.FileName = commandName
        processInfo.StartInfo.Arguments = arguments
        processInfo.StartInfo.UseShellExecute = False
        processInfo.StartInfo.CreateNoWindow = True
        processInfo.StartInfo.RedirectStandardOutput = True
        processInfo.StartInfo.RedirectStandardError = True
        processInfo.Start()

        ' ReadToEnd blocks until the command closes its output, so the returned text is complete
        ' before the wait begins.
        result = processInfo.StandardOutput.ReadToEnd()

        Dim errorMessage As String = processInfo.StandardError.ReadToEnd()
        Try
            processInfo.WaitForExit(CInt(TimeSpan.FromSeconds(2).TotalMilliseconds))
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "ExecuteCommandAndCaptureOutput " & commandName & " " & arguments, ex)
        End Try
        End Using

        Return result
    End Function


End Class
