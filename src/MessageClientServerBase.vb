Imports System.Text

''' <summary>
''' Shared part of the TCP message client: buffer size, text encoding, and the accepted, closed
''' and message events, raised through the Protected On... methods.
''' </summary>
Public Class MessageClientServerBase
    Implements IDisposable

    Private Const DEFAULTBUFFERSIZE As Integer = 1024

    Private ReadOnly _bufferSize As Integer
    Private ReadOnly _encoding As Encoding
    Private isDisposed As Boolean = False

    Public Event MessageReceived As MessageReceivedEventHandler
    Public Event ConnectionClosed As ConnectionEventHandler
    Public Event ConnectionAccepted As ConnectionEventHandler

    Protected Sub New()
        Me.New(DEFAULTBUFFERSIZE, System.Text.Encoding.UTF8)
    End Sub

    Protected Sub New(bufferSize As Integer)
        Me.New(bufferSize, System.Text.Encoding.UTF8)
    End Sub

    Protected Sub New(encoding As Encoding)
        Me.New(DEFAULTBUFFERSIZE, encoding)
    End Sub

    Protected Sub New(bufferSize As Integer, encoding As Encoding)
        ' A size below 1 or no encoding falls back to the defaults.
        If bufferSize < 1 Then bufferSize = DEFAULTBUFFERSIZE
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        _bufferSize = bufferSize
        _encoding = encoding
    End Sub

    ''' <summary>
    ''' Size of one read from the stream.
    ''' </summary>
    Public ReadOnly Property BufferSize() As Integer
        Get
            Return _bufferSize
        End Get
    End Property

    ''' <summary>
    ''' Turns sent text into bytes and received bytes into text.
    ''' </summary>
    Public ReadOnly Property Encoding() As Encoding
        Get
            Return _encoding
        End Get
    End Property

    Protected Overridable Sub OnConnectionAccepted(e As ConnectionEventArgs)
        RaiseEvent ConnectionAccepted(Me, e)
    End Sub

    Protected Overridable Sub OnConnectionClosed(e As ConnectionEventArgs)
        RaiseEvent ConnectionClosed(Me, e)
    End Sub

    Protected Overridable Sub OnMessageReceived(e As MessageReceivedEventArgs)
        RaiseEvent MessageReceived(Me, e)
    End Sub

    ''' <summary>
    ''' The base holds nothing to release; derived classes close their connections and call this.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
