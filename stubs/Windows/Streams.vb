' Stand-in for the Windows Runtime buffers, their reader and CryptographicBuffer, which cannot run under Mono: plain byte work. Only the types and members VALNEVIA calls, and CreateFromByteArray to fill a buffer.
Option Strict On
Option Explicit On

Namespace Windows.Storage.Streams

    Public Interface IBuffer
        ReadOnly Property Capacity As UInteger
        Property Length As UInteger
    End Interface

    ''' <summary>
    ''' A buffer of Capacity bytes, the first Length of which hold data.
    ''' </summary>
    Public NotInheritable Class Buffer
        Implements IBuffer

        Friend ReadOnly Bytes As Byte()
        Private iLength As UInteger

        Public Sub New(capacity As UInteger)
            Bytes = New Byte(CInt(capacity) - 1) {}
        End Sub

        Public ReadOnly Property Capacity As UInteger Implements IBuffer.Capacity
            Get
                Return CUInt(Bytes.Length)
            End Get
        End Property

        Public Property Length As UInteger Implements IBuffer.Length
            Get
                Return iLength
            End Get
            Set(value As UInteger)
                If value > Capacity Then Throw New ArgumentOutOfRangeException("value")
                iLength = value
            End Set
        End Property

        ''' <summary>
        ''' The data bytes of a buffer made here; another IBuffer cannot be read.
        ''' </summary>
        Friend Shared Function DataOf(buffer As IBuffer) As Byte()
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
            Dim oBuffer As Buffer = TryCast(buffer, Buffer)
            If oBuffer Is Nothing Then Throw New ArgumentException("Not a Windows.Storage.Streams.Buffer", "buffer")
            Dim bytes(CInt(oBuffer.Length) - 1) As Byte
            Array.Copy(oBuffer.Bytes, bytes, bytes.Length)
            Return bytes
        End Function
    End Class

    Public Enum UnicodeEncoding
        Utf8
        Utf16LE
        Utf16BE
    End Enum

    ''' <summary>
    ''' Reads a buffer from its start.
    ''' </summary>
    Public NotInheritable Class DataReader
        Implements IDisposable

        Private ReadOnly bytes As Byte()
        Private iPosition As Integer

        Public Property UnicodeEncoding As UnicodeEncoding = UnicodeEncoding.Utf8

        Private Sub New(data As Byte())
            bytes = data
        End Sub

        Public Shared Function FromBuffer(buffer As IBuffer) As DataReader
            Return New DataReader(Windows.Storage.Streams.Buffer.DataOf(buffer))
        End Function

        Public ReadOnly Property UnconsumedBufferLength As UInteger
            Get
                Return CUInt(bytes.Length - iPosition)
            End Get
        End Property

        ''' <summary>
        ''' Reads codeUnitCount code units: bytes for UTF-8, two-byte units for UTF-16.
        ''' </summary>
        Public Function ReadString(codeUnitCount As UInteger) As String
            Dim iBytes As Integer = CInt(codeUnitCount) * If(UnicodeEncoding = UnicodeEncoding.Utf8, 1, 2)
            If iBytes > bytes.Length - iPosition Then Throw New ArgumentOutOfRangeException("codeUnitCount")
            Dim oEncoding As Text.Encoding
            Select Case UnicodeEncoding
                Case UnicodeEncoding.Utf16LE
                    oEncoding = Text.Encoding.Unicode
                Case UnicodeEncoding.Utf16BE
                    oEncoding = Text.Encoding.BigEndianUnicode
                Case Else
                    oEncoding = Text.Encoding.UTF8
            End Select
            Dim s As String = oEncoding.GetString(bytes, iPosition, iBytes)
            iPosition += iBytes
            Return s
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Windows.Security.Cryptography

    Public NotInheritable Class CryptographicBuffer
        Private Sub New()
        End Sub

        Public Shared Function CreateFromByteArray(value As Byte()) As Windows.Storage.Streams.IBuffer
            Dim oBuffer As New Windows.Storage.Streams.Buffer(CUInt(value.Length))
            Array.Copy(value, oBuffer.Bytes, value.Length)
            oBuffer.Length = CUInt(value.Length)
            Return oBuffer
        End Function

        ''' <summary>
        ''' Two lowercase hex digits per byte.
        ''' </summary>
        Public Shared Function EncodeToHexString(buffer As Windows.Storage.Streams.IBuffer) As String
            Dim sb As New Text.StringBuilder
            For Each b As Byte In Windows.Storage.Streams.Buffer.DataOf(buffer)
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString
        End Function
    End Class

End Namespace
