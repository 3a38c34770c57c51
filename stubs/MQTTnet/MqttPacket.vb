' Stand-in for MQTTnet, whose served versions have no net48 build: the MQTT 3.1.1 / 5.0 packet framing shared by the client and the broker.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Security.Authentication
Imports System.Text

Namespace MQTTnet

    ''' <summary>
    ''' Control packet types (the high nibble of the fixed header).
    ''' </summary>
    Friend Enum PacketType As Byte
        Connect = 1
        ConnAck = 2
        Publish = 3
        PubAck = 4
        PubRec = 5
        PubRel = 6
        PubComp = 7
        Subscribe = 8
        SubAck = 9
        Unsubscribe = 10
        UnsubAck = 11
        PingReq = 12
        PingResp = 13
        Disconnect = 14
    End Enum

    ''' <summary>
    ''' One control packet: type, the four flag bits and the variable header plus payload.
    ''' </summary>
    Friend Class MqttPacket
        Public Type As PacketType
        Public Flags As Byte
        Public Body As Byte()

        ''' <summary>
        ''' Reads one packet; Nothing when the stream ends cleanly before a new packet.
        ''' </summary>
        Public Shared Function Read(oStream As Stream) As MqttPacket
            Dim iFirst As Integer = oStream.ReadByte()
            If iFirst < 0 Then Return Nothing
            Dim iLength As Integer = 0
            Dim iShift As Integer = 0
            Do
                Dim b As Integer = oStream.ReadByte()
                If b < 0 Then Throw New EndOfStreamException("Connection closed inside a packet header")
                iLength = iLength Or ((b And &H7F) << iShift)
                iShift += 7
                If (b And &H80) = 0 Then Exit Do
                If iShift > 21 Then Throw New InvalidDataException("Bad remaining length")
            Loop
            Dim aBody(iLength - 1) As Byte
            Dim iRead As Integer = 0
            While iRead < iLength
                Dim n As Integer = oStream.Read(aBody, iRead, iLength - iRead)
                If n <= 0 Then Throw New EndOfStreamException("Connection closed inside a packet")
                iRead += n
            End While
            Return New MqttPacket With {.Type = CType(iFirst >> 4, PacketType), .Flags = CByte(iFirst And &HF), .Body = aBody}
        End Function

        ''' <summary>
        ''' Frames and writes one packet in a single Write call. The caller serialises writers.
        ''' </summary>
        Public Shared Sub Write(oStream As Stream, eType As PacketType, bFlags As Byte, aBody As Byte())
            Dim oFrame As New MemoryStream(aBody.Length + 5)
            oFrame.WriteByte(CByte((CInt(eType) << 4) Or bFlags))
            MqttWriter.WriteVarInt(oFrame, aBody.Length)
            oFrame.Write(aBody, 0, aBody.Length)
            oStream.Write(oFrame.GetBuffer(), 0, CInt(oFrame.Length))
            oStream.Flush()
        End Sub
    End Class

    ''' <summary>
    ''' Builds a packet body.
    ''' </summary>
    Friend Class MqttWriter
        Private ReadOnly oBuffer As New MemoryStream()

        Public Shared Sub WriteVarInt(oStream As Stream, iValue As Integer)
            Do
                Dim b As Integer = iValue And &H7F
                iValue >>= 7
                If iValue > 0 Then b = b Or &H80
                oStream.WriteByte(CByte(b))
            Loop While iValue > 0
        End Sub

        Public Function Byte1(b As Integer) As MqttWriter
            oBuffer.WriteByte(CByte(b And &HFF))
            Return Me
        End Function

        Public Function UInt16(i As Integer) As MqttWriter
            oBuffer.WriteByte(CByte((i >> 8) And &HFF))
            oBuffer.WriteByte(CByte(i And &HFF))
            Return Me
        End Function

        Public Function VarInt(i As Integer) As MqttWriter
            WriteVarInt(oBuffer, i)
            Return Me
        End Function

        ''' <summary>
        ''' Two length bytes, then the data.
        ''' </summary>
        Public Function Binary(a As Byte()) As MqttWriter
            If a Is Nothing Then a = New Byte() {}
            UInt16(a.Length)
            oBuffer.Write(a, 0, a.Length)
            Return Me
        End Function

        Public Function Str(s As String) As MqttWriter
            Return Binary(Encoding.UTF8.GetBytes(If(s, "")))
        End Function

        Public Function Raw(a As Byte()) As MqttWriter
            If a IsNot Nothing Then oBuffer.Write(a, 0, a.Length)
            Return Me
        End Function

        ''' <summary>
        ''' An MQTT 5 property block from an already built list of properties (may be empty).
        ''' </summary>
        Public Function Properties(oProps As MqttWriter) As MqttWriter
            Dim a As Byte() = If(oProps Is Nothing, New Byte() {}, oProps.ToArray())
            VarInt(a.Length)
            Return Raw(a)
        End Function

        Public Function ToArray() As Byte()
            Return oBuffer.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Reads a packet body from the front.
    ''' </summary>
    Friend Class MqttReader
        Private ReadOnly aBody As Byte()
        Public Position As Integer

        Public Sub New(a As Byte())
            aBody = a
        End Sub

        Public ReadOnly Property Remaining As Integer
            Get
                Return aBody.Length - Position
            End Get
        End Property

        Public Function Byte1() As Byte
            If Remaining < 1 Then Throw New InvalidDataException("Packet too short")
            Position += 1
            Return aBody(Position - 1)
        End Function

        Public Function UInt16() As Integer
            Return (CInt(Byte1()) << 8) Or Byte1()
        End Function

        Public Function VarInt() As Integer
            Dim iValue As Integer = 0
            Dim iShift As Integer = 0
            Do
                Dim b As Byte = Byte1()
                iValue = iValue Or ((b And &H7F) << iShift)
                iShift += 7
                If (b And &H80) = 0 Then Return iValue
                If iShift > 21 Then Throw New InvalidDataException("Bad variable integer")
            Loop
        End Function

        Public Function Bytes(iCount As Integer) As Byte()
            If iCount < 0 OrElse iCount > Remaining Then Throw New InvalidDataException("Packet too short")
            Dim a(iCount - 1) As Byte
            Array.Copy(aBody, Position, a, 0, iCount)
            Position += iCount
            Return a
        End Function

        Public Function Binary() As Byte()
            Return Bytes(UInt16())
        End Function

        Public Function Str() As String
            Return Encoding.UTF8.GetString(Binary())
        End Function

        Public Function Rest() As Byte()
            Return Bytes(Remaining)
        End Function

        ''' <summary>
        ''' Skips an MQTT 5 property block.
        ''' </summary>
        Public Sub SkipProperties()
            Bytes(VarInt())
        End Sub
    End Class

    Friend Module MqttCommon
        ''' <summary>
        ''' True when sTopic (a topic name) matches sFilter (which may hold + and #). Topics that
        ''' start with $ are not matched by a wildcard in the first level.
        ''' </summary>
        Public Function TopicMatches(sFilter As String, sTopic As String) As Boolean
            If sTopic.StartsWith("$") AndAlso (sFilter.StartsWith("+") OrElse sFilter.StartsWith("#")) Then Return False
            Dim aFilter As String() = sFilter.Split("/"c)
            Dim aTopic As String() = sTopic.Split("/"c)
            For i As Integer = 0 To aFilter.Length - 1
                If aFilter(i) = "#" Then Return True
                If i >= aTopic.Length Then Return False
                If aFilter(i) <> "+" AndAlso aFilter(i) <> aTopic(i) Then Return False
            Next
            Return aFilter.Length = aTopic.Length
        End Function

        ''' <summary>
        ''' A filter is valid when + and # each fill a whole level and # is the last level.
        ''' </summary>
        Public Function IsValidFilter(sFilter As String) As Boolean
            If String.IsNullOrEmpty(sFilter) Then Return False
            Dim aLevels As String() = sFilter.Split("/"c)
            For i As Integer = 0 To aLevels.Length - 1
                Dim s As String = aLevels(i)
                If s.Contains("#") AndAlso (s <> "#" OrElse i <> aLevels.Length - 1) Then Return False
                If s.Contains("+") AndAlso s <> "+" Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The TLS versions to offer. Values that name no TLS version (None, SSL 3, or a raw
        ''' setting number cast to SslProtocols) fall back to TLS 1.2.
        ''' </summary>
        Public Function TlsProtocols(eProtocols As SslProtocols) As SslProtocols
            Dim eTls As SslProtocols = eProtocols And (SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12)
            If eTls = SslProtocols.None Then eTls = SslProtocols.Tls12
            Return eTls
        End Function
    End Module

End Namespace
