Option Strict Off
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Renci.SshNet

''' <summary>
''' One serial port, or a serial-over-IP address such as 192.168.1.21:6639, from the Local page's
''' serial table. The same class serves the code's Serial and SerialConnection. A port name without
''' its prefix gets the INI setting SerialPortPrefix (COM on Windows, /dev/ttyUSB on Linux); a name
''' with a colon is a network address, raw, Telnet (Protocol 1) or SSH (Protocol 2), with Credentials
''' "user:password" logging in. Received lines (ended by the EOL byte, or by three quiet seconds
''' when EOL is blank) go in as messages on Serial/&lt;port&gt;/Receive and as the port device's
''' string; the decoders HEX, LD2410C and Jacuzzi pass the bytes as hex instead.
''' </summary>
Class SerialDevice

    Private sRow As String = ""
    Private sPort As String = ""
    Private sBaud As String = ""
    Private sEOL As String = ""
    Private sRate As String = ""
    Private sDesiredOpen As String = ""
    Private sProtocol As String = "0"
    Private sCredentials As String = ""
    Private sDecoder As String = ""

    Private oPort As SerialPort
    Private oTcp As TcpClient
    Private oSsh As SshClient
    Private oStream As Stream
    Private bOpen As Boolean = False
    Private dLastSend As Date = Date.MinValue
    Private ReadOnly oSendLock As New Object
    ''' <summary>
    ''' Telnet login: the prompts already answered, and the text seen since the last answer.
    ''' </summary>
    Private bUserSent As Boolean = False
    Private bPasswordSent As Boolean = False
    Private sPrompt As String = ""

    Private Const TELNET_IAC As Byte = 255
    Private Const FIONREAD As Integer = &H541B

    Private Declare Function ioctl Lib "libc" (ByVal iFd As Integer, ByVal iRequest As Long, ByRef iCount As Integer) As Integer

    Public Sub New()
    End Sub

    Public Property Row As String
        Get
            Return sRow
        End Get
        Set(value As String)
            sRow = value
        End Set
    End Property

    ''' <summary>
    ''' The port name, or an IP address with its port. SerialDictionary is keyed by it.
    ''' </summary>
    Public Property Port As String
        Get
            Return sPort
        End Get
        Set(value As String)
            sPort = value
        End Set
    End Property

    Public Property Baud As String
        Get
            Return sBaud
        End Get
        Set(value As String)
            sBaud = value
        End Set
    End Property

    Public Property EOL As String
        Get
            Return sEOL
        End Get
        Set(value As String)
            sEOL = value
        End Set
    End Property

    Public Property Rate As String
        Get
            Return sRate
        End Get
        Set(value As String)
            sRate = value
        End Set
    End Property

    ''' <summary>
    ''' Whether the port should be open, as stored in the INI file.
    ''' </summary>
    Public Property DesiredOpen As String
        Get
            Return sDesiredOpen
        End Get
        Set(value As String)
            sDesiredOpen = value
        End Set
    End Property

    Public Property Protocol As String
        Get
            Return sProtocol
        End Get
        Set(value As String)
            sProtocol = value
        End Set
    End Property

    Public Property Credentials As String
        Get
            Return sCredentials
        End Get
        Set(value As String)
            sCredentials = value
        End Set
    End Property

    Public Property Decoder As String
        Get
            Return sDecoder
        End Get
        Set(value As String)
            sDecoder = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the nine fields in the order stored in the SERIAL section of the INI file:
    ''' Row;Port;Baud;EOL;Rate;DesiredOpen;Protocol;Credentials;Decoder. Missing fields are left
    ''' empty, but Protocol stays 0 (Raw), the number the page shows.
    ''' </summary>
    Public Sub Update(ByVal asFields() As String)
        If asFields Is Nothing Then Exit Sub
        Dim a(8) As String
        For i As Integer = 0 To 8
            If i < asFields.Length AndAlso asFields(i) IsNot Nothing Then a(i) = asFields(i) Else a(i) = ""
        Next
        sRow = a(0)
        sPort = a(1)
        sBaud = a(2)
        sEOL = a(3)
        sRate = a(4)
        sDesiredOpen = a(5)
        If a(6) <> "" Then sProtocol = a(6)
        sCredentials = a(7)
        sDecoder = a(8)
    End Sub

    ''' <summary>
    ''' Opens the port, or connects to the address, and starts reading. The port device shows the
    ''' open state.
    ''' </summary>
    Public Sub OpenPort(ByVal sPortName As String, ByVal iBaud As Integer)
        sDesiredOpen = "True"
        Try
            If bOpen Then ClosePort()
            If InStr(sPortName, ":") > 0 Then
                Dim iColon As Integer = sPortName.LastIndexOf(":"c)
                If sProtocol = "2" Then
                    ' A shell on a plain terminal: its lines go and come as on a Telnet row.
                    Dim asCredentials() As String = sCredentials.Split(New Char() {":"c}, 2)
                    oSsh = New SshClient(sPortName.Substring(0, iColon), CInt(sPortName.Substring(iColon + 1)), asCredentials(0), If(asCredentials.Length > 1, asCredentials(1), ""))
                    oSsh.Connect()
                    oStream = oSsh.CreateShellStream("dumb", 80, 24, 0, 0, 1024)
                Else
                    oTcp = New TcpClient()
                    oTcp.Connect(sPortName.Substring(0, iColon), CInt(sPortName.Substring(iColon + 1)))
                    oStream = oTcp.GetStream()
                End If
            Else
                Dim sPrefix As String = hs.GetINISetting("General", "SerialPortPrefix", If(gLinux, "/dev/ttyUSB", "COM"), MQTT_INI_FILE).Replace(Chr(34), "")
                Dim sName As String = sPortName
                If Not sName.StartsWith("/") AndAlso Not sName.ToUpper.StartsWith("COM") Then sName = sPrefix & sName
                oPort = New SerialPort(sName, iBaud, Parity.None, 8, StopBits.One)
                Try
                    oPort.Open()
                    oStream = oPort.BaseStream
                Catch ex As IOException When gLinux AndAlso File.Exists(sName)
                    ' A line that takes no modem-control signals (a pseudo-terminal, some
                    ' adapters) is read and written as the device file itself.
                    hsWritelog(PLUGIN_DEBUG, "Serial " & sName & " opened as a file: " & ex.Message)
                    oPort = Nothing
                    oStream = New FileStream(sName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                End Try
            End If
            bOpen = True
            bUserSent = False
            bPasswordSent = False
            sPrompt = ""
            Dim oReader As New Thread(AddressOf ReadThread)
            oReader.IsBackground = True
            oReader.Start()
            hsWritelog(PLUGIN_NAME, "Serial " & sPortName & " open")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Serial OpenPort " & sPortName, ex)
            ClosePort()
        End Try
        ShowState()
    End Sub

    ''' <summary>
    ''' Closes the port; whether it should be open (DesiredOpen) is left as it is.
    ''' </summary>
    Public Sub ClosePort()
        bOpen = False
        Try
            If oPort IsNot Nothing Then oPort.Close()
            If oTcp IsNot Nothing Then oTcp.Close()
            If oStream IsNot Nothing Then oStream.Close()
            If oSsh IsNot Nothing Then oSsh.Dispose()
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Serial ClosePort " & sPort, ex)
        End Try
        oPort = Nothing
        oTcp = Nothing
        oSsh = Nothing
        oStream = Nothing
        ShowState()
    End Sub

    ''' <summary>
    ''' Opens or closes the port for the Int32.MaxValue and Int32.MinValue control values.
    ''' </summary>
    Public Sub ManagePort(ByVal dValue As Double)
        If dValue = SERIALOPEN Then
            OpenPort(sPort, BaudRate())
        ElseIf dValue = SERIALCLOSE Then
            ClosePort()
            sDesiredOpen = "False"
        End If
        Save()
    End Sub

    ''' <summary>
    ''' Checked once the plugin has started: a port that should be open is opened.
    ''' </summary>
    Public Sub Test()
        If sPort = "" Then Exit Sub
        If sDesiredOpen = "" OrElse sDesiredOpen = "True" OrElse sDesiredOpen = "1" Then
            OpenPort(sPort, BaudRate())
        Else
            ShowState()
        End If
    End Sub

    ''' <summary>
    ''' Sends the text with the EOL byte after it, no sooner than Rate ms after the last send.
    ''' </summary>
    Public Sub SendText(ByVal sText As String)
        Dim aBytes As New List(Of Byte)(Encoding.UTF8.GetBytes(sText))
        If IsNumeric(sEOL) Then aBytes.Add(CByte(CInt(sEOL) And 255))
        SendBytes(aBytes.ToArray)
        hsWritelog(PLUGIN_DEBUG, "Serial " & sPort & " sent " & sText)
    End Sub

    ''' <summary>
    ''' Sends one command to the spa: a frame 7E, length, the message type of the device's key
    ''' (".../Jacuzzi:&lt;type hex&gt;"), the command bytes, the CRC-8 and 7E. A command written as
    ''' hex goes as those bytes, a number as one byte.
    ''' </summary>
    Public Sub SendJacuzzi(ByVal oMQTT As MqttReport, ByVal sCommand As String)
        Try
            Dim sType As String = oMQTT.Source.Substring(oMQTT.Source.LastIndexOf("Jacuzzi:") + 8)
            Dim aBody As New List(Of Byte)(HexToBytes(sType))
            If IsNumeric(sCommand) Then
                aBody.Add(CByte(CInt(sCommand) And 255))
            Else
                aBody.AddRange(HexToBytes(sCommand))
            End If
            Dim aFrame As New List(Of Byte) From {&H7E, CByte(aBody.Count + 2)}
            aFrame.AddRange(aBody)
            aFrame.Add(JacuzziCRC(aFrame.Skip(1).ToArray))
            aFrame.Add(&H7E)
            SendBytes(aFrame.ToArray)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SendJacuzzi " & oMQTT.Source & " " & sCommand, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A frame from the spa as hex. Each message type gets a device
    ''' Serial/&lt;port&gt;/Jacuzzi:&lt;type&gt; whose value is the first data byte and whose string
    ''' is the data. Frames with a wrong length or CRC are dropped.
    ''' </summary>
    Public Sub JacuzziReceive(ByVal sTopic As String, ByVal sPayload As String)
        Try
            Dim aFrame() As Byte = HexToBytes(sPayload)
            If aFrame.Length < 7 OrElse aFrame(0) <> &H7E OrElse aFrame(aFrame.Length - 1) <> &H7E Then Exit Sub
            If aFrame(1) <> aFrame.Length - 2 Then Exit Sub
            If JacuzziCRC(aFrame.Skip(1).Take(aFrame.Length - 3).ToArray) <> aFrame(aFrame.Length - 2) Then Exit Sub
            Dim sType As String = BitConverter.ToString(aFrame, 2, 3).Replace("-", "")
            Dim sData As String = BitConverter.ToString(aFrame, 5, aFrame.Length - 7).Replace("-", "")
            Dim sSource As String = sTopic & ":" & sType
            Dim oMQTT As New MqttReport
            If Not MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then
                Dim iParent As Integer
                Dim sParent As String = "Serial"
                If Not ParentDictionary.TryGetValue(sParent, iParent) Then iParent = NewParent(sParent)
                oMQTT = New MqttReport
                With oMQTT
                    .Init()
                    .Source = sSource
                    .Topic = sSource & "/Send"
                    .Template = ""
                    .Accept = True
                    .PluginDevice = 1
                    .StatusType = StatusTypes.Number
                    .Ref = UseNextVirtualDevice(sSource.Replace("/", "-"), sSource, "Jacuzzi", iParent, False)
                    .Misc = DEFAULTMISC
                    AddToMQTTRefDictionary(.Ref, sSource)
                    MQTTReceiveDictionaryAdd(sSource, oMQTT)
                    UpdateDeviceProperties(oMQTT, False)
                    Database.SaveReceive(oMQTT)
                End With
            End If
            oMQTT.Payload = sData
            oMQTT.LastDate = Now
            If hs.DoesRefExist(oMQTT.Ref) Then
                If sData.Length >= 2 Then hs.UpdateFeatureValueByRef(oMQTT.Ref, Convert.ToInt32(sData.Substring(0, 2), 16))
                hs.UpdateFeatureValueStringByRef(oMQTT.Ref, sData)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "JacuzziReceive " & sTopic & "=" & sPayload, ex)
        End Try
    End Sub

    Public Sub Shutdown()
        ClosePort()
    End Sub

    Private Function BaudRate() As Integer
        If IsNumeric(sBaud) Then Return CInt(sBaud)
        Return 9600
    End Function

    Private Function PortTopic() As String
        Return SERIALTOPIC & sPort.Replace(":", "_")
    End Function

    ''' <summary>
    ''' The port device's value: SERIALOPEN while open, SERIALCLOSE otherwise.
    ''' </summary>
    Private Sub ShowState()
        Try
            Dim oMQTT As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(PortTopic(), oMQTT) AndAlso hs.DoesRefExist(oMQTT.Ref) Then
                hs.UpdateFeatureValueByRef(oMQTT.Ref, If(bOpen, SERIALOPEN, SERIALCLOSE))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SendBytes(ByVal aBytes() As Byte)
        SyncLock oSendLock
            Try
                If Not bOpen OrElse oStream Is Nothing Then
                    hsWritelog(PLUGIN_NAME, "Serial " & sPort & " is not open")
                    Exit Sub
                End If
                If IsNumeric(sRate) AndAlso CInt(sRate) > 0 Then
                    Dim dWait As Double = CInt(sRate) - Now.Subtract(dLastSend).TotalMilliseconds
                    If dWait > 0 Then Thread.Sleep(CInt(dWait))
                End If
                oStream.Write(aBytes, 0, aBytes.Length)
                oStream.Flush()
                dLastSend = Now
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Serial send " & sPort, ex)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads while the port is open. Text is cut at the EOL byte, or after three quiet seconds
    ''' when EOL is blank; LD2410C takes every chunk as it comes; Jacuzzi cuts frames at 7E.
    ''' </summary>
    Private Sub ReadThread()
        Dim aLine As New List(Of Byte)
        Dim dLastByte As Date = Now
        Dim oStreamRead As Stream = oStream
        Dim aBuffer(1023) As Byte
        While bOpen AndAlso Not gShutdown AndAlso oStream Is oStreamRead
            Try
                Dim iAvailable As Integer
                If oPort IsNot Nothing Then
                    iAvailable = oPort.BytesToRead
                ElseIf oTcp IsNot Nothing Then
                    iAvailable = oTcp.Available
                    ' Readable with still nothing to read: the other side has closed.
                    If iAvailable = 0 AndAlso oTcp.Client.Poll(0, SelectMode.SelectRead) AndAlso oTcp.Available = 0 Then
                        hsWritelog(PLUGIN_NAME, "Serial " & sPort & " closed by the other side")
                        ClosePort()
                        Exit While
                    End If
                ElseIf oSsh IsNot Nothing Then
                    iAvailable = CInt(oStreamRead.Length)
                    If iAvailable = 0 AndAlso Not oSsh.IsConnected Then
                        hsWritelog(PLUGIN_NAME, "Serial " & sPort & " closed by the other side")
                        ClosePort()
                        Exit While
                    End If
                Else
                    ' A device file: the bytes waiting, as BytesToRead asks the line, so that no read
                    ' waits on a file that ClosePort closes.
                    If ioctl(CType(oStreamRead, FileStream).SafeFileHandle.DangerousGetHandle.ToInt32, FIONREAD, iAvailable) <> 0 Then iAvailable = 0
                End If
                If iAvailable = 0 Then
                    If sEOL = "" AndAlso aLine.Count > 0 AndAlso Now.Subtract(dLastByte).TotalSeconds >= 3 Then
                        Receive(aLine.ToArray)
                        aLine.Clear()
                    End If
                    Thread.Sleep(20)
                    Continue While
                End If
                Dim iRead As Integer = oStreamRead.Read(aBuffer, 0, Math.Min(iAvailable, aBuffer.Length))
                If iRead = 0 Then Exit While
                dLastByte = Now
                Dim aRead() As Byte = aBuffer.Take(iRead).ToArray
                If oTcp IsNot Nothing AndAlso sProtocol = "1" Then aRead = Telnet(aRead)
                If sDecoder = SerialModule.LD2410C Then
                    Receive(aRead)
                    Continue While
                End If
                For Each b As Byte In aRead
                    If sDecoder = SerialModule.JACUZZI Then
                        ' 7E both opens and closes a frame, so a 7E on an empty frame opens one.
                        aLine.Add(b)
                        If b = &H7E AndAlso aLine.Count > 1 Then
                            Receive(aLine.ToArray)
                            aLine.Clear()
                        End If
                    ElseIf IsNumeric(sEOL) AndAlso b = (CInt(sEOL) And 255) Then
                        Receive(aLine.ToArray)
                        aLine.Clear()
                    Else
                        aLine.Add(b)
                    End If
                Next
            Catch ex As Exception
                ' A read of a port that ClosePort has just closed fails.
                If Not bOpen OrElse oStream IsNot oStreamRead Then Exit While
                hsWritelogEx(PLUGIN_NAME, "Serial read " & sPort, ex)
                Thread.Sleep(1000)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' One line, chunk or frame in: a message for the decoder, and the port device's string.
    ''' </summary>
    Private Sub Receive(ByVal aBytes() As Byte)
        If aBytes.Length = 0 Then Exit Sub
        Dim sHex As String = BitConverter.ToString(aBytes).Replace("-", "")
        Select Case sDecoder
            Case SerialModule.JACUZZI
                SendMQTTInternal(PortTopic() & "/" & SerialModule.JACUZZI, sHex)
            Case SerialModule.LD2410C
                SendMQTTInternal(PortTopic() & "/" & SerialModule.LD2410C & "/Receive", "{""SSerialReceived"":""" & sHex & """}")
            Case "HEX"
                SendMQTTInternal(PortTopic() & "/Receive", sHex)
            Case Else
                Dim sLine As String = Encoding.UTF8.GetString(aBytes).TrimEnd(ChrW(13))
                If sLine = "" Then Exit Sub
                SendMQTTInternal(PortTopic() & "/Receive", sLine)
                Dim oMQTT As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(PortTopic(), oMQTT) AndAlso hs.DoesRefExist(oMQTT.Ref) Then
                    hs.UpdateFeatureValueStringByRef(oMQTT.Ref, sLine)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Drops Telnet commands from the bytes read, refuses every option offered, and answers the
    ''' login and password prompts from Credentials.
    ''' </summary>
    Private Function Telnet(ByVal aIn() As Byte) As Byte()
        Dim aOut As New List(Of Byte)
        Dim i As Integer = 0
        While i < aIn.Length
            If aIn(i) = TELNET_IAC AndAlso i + 1 < aIn.Length Then
                Dim bCommand As Byte = aIn(i + 1)
                If bCommand >= 251 AndAlso bCommand <= 254 AndAlso i + 2 < aIn.Length Then
                    ' WILL or WONT is answered DONT, DO or DONT is answered WONT.
                    Dim bAnswer As Byte = If(bCommand = 251 OrElse bCommand = 252, CByte(254), CByte(252))
                    SendBytes({TELNET_IAC, bAnswer, aIn(i + 2)})
                    i += 3
                ElseIf bCommand = TELNET_IAC Then
                    aOut.Add(TELNET_IAC)
                    i += 2
                Else
                    i += 2
                End If
            Else
                aOut.Add(aIn(i))
                i += 1
            End If
        End While
        If sCredentials <> "" AndAlso Not bPasswordSent Then
            sPrompt &= Encoding.ASCII.GetString(aOut.ToArray)
            Dim sSeen As String = sPrompt.TrimEnd.ToLower
            Dim asCredentials() As String = sCredentials.Split(New Char() {":"c}, 2)
            If Not bUserSent AndAlso (sSeen.EndsWith("login:") OrElse sSeen.EndsWith("username:")) Then
                bUserSent = True
                sPrompt = ""
                SendBytes(Encoding.ASCII.GetBytes(asCredentials(0) & vbCrLf))
            ElseIf sSeen.EndsWith("password:") Then
                bPasswordSent = True
                sPrompt = ""
                SendBytes(Encoding.ASCII.GetBytes(If(asCredentials.Length > 1, asCredentials(1), "") & vbCrLf))
            End If
        End If
        Return aOut.ToArray
    End Function

    Private Shared Function HexToBytes(ByVal sHex As String) As Byte()
        Dim sClean As String = sHex.Replace(" ", "").Replace("-", "")
        Dim aBytes(sClean.Length \ 2 - 1) As Byte
        For i As Integer = 0 To aBytes.Length - 1
            aBytes(i) = Convert.ToByte(sClean.Substring(i * 2, 2), 16)
        Next
        Return aBytes
    End Function

    ''' <summary>
    ''' The spa's CRC-8 over length, type and data: polynomial 07, start 02, result XOR 02.
    ''' </summary>
    Private Shared Function JacuzziCRC(ByVal aBytes() As Byte) As Byte
        Dim iCRC As Integer = &H2
        For Each b As Byte In aBytes
            iCRC = iCRC Xor b
            For iBit As Integer = 1 To 8
                If (iCRC And &H80) <> 0 Then iCRC = ((iCRC << 1) Xor &H7) And &HFF Else iCRC = (iCRC << 1) And &HFF
            Next
        Next
        Return CByte(iCRC Xor &H2)
    End Function

    ''' <summary>
    ''' Writes this port's row of the SERIAL section, as the Local page does.
    ''' </summary>
    Private Sub Save()
        If sRow = "" Then Exit Sub
        hs.SaveINISetting("SERIAL", sRow, sRow & ";" & sPort & ";" & sBaud & ";" & sEOL & ";" & sRate & ";" & sDesiredOpen & ";" & sProtocol & ";" & CryptVBS(sCredentials, "SERIAL") & ";" & sDecoder, MQTT_INI_FILE)
    End Sub

End Class
