' Stand-in helper: the TCP server that the Intesis WMP unit, the AirTouch controller and the Epson projector answer with.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Accepts any number of clients on address:port. The bytes each client sends gather in its own buffer;
''' the unit takes the complete messages out of it and returns the reply, which goes back to that client.
''' </summary>
Public MustInherit Class UnitTcp
    Implements IDisposable

    Private ReadOnly oListener As TcpListener
    Private ReadOnly oClients As New List(Of NetworkStream)

    Protected Sub New(sAddress As String, iPort As Integer)
        oListener = New TcpListener(IPAddress.Parse(sAddress), iPort)
        oListener.Start()
        Dim oThread As New Thread(AddressOf Accept) With {.IsBackground = True}
        oThread.Start()
    End Sub

    ''' <summary>Takes the complete messages from the start of the buffer and returns the reply (Nothing for none).</summary>
    Protected MustOverride Function Answer(aBuffer As List(Of Byte)) As Byte()

    Private Sub Accept()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                Dim oThread As New Thread(Sub() Serve(oClient)) With {.IsBackground = True}
                oThread.Start()
            Loop
        Catch
        End Try
    End Sub

    Private Sub Serve(oClient As TcpClient)
        Dim oStream As NetworkStream = oClient.GetStream()
        SyncLock oClients
            oClients.Add(oStream)
        End SyncLock
        Try
            Dim aBuffer As New List(Of Byte)
            Dim aRead(1023) As Byte
            Do
                Dim n As Integer = oStream.Read(aRead, 0, aRead.Length)
                If n <= 0 Then Exit Do
                aBuffer.AddRange(aRead.Take(n))
                Dim aReply() As Byte
                SyncLock Me
                    aReply = Answer(aBuffer)
                End SyncLock
                If aReply IsNot Nothing AndAlso aReply.Length > 0 Then
                    SyncLock oClients
                        oStream.Write(aReply, 0, aReply.Length)
                    End SyncLock
                End If
            Loop
        Catch
        Finally
            SyncLock oClients
                oClients.Remove(oStream)
            End SyncLock
            oClient.Close()
        End Try
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        oListener.Stop()
        SyncLock oClients
            For Each oStream As NetworkStream In oClients
                oStream.Close()
            Next
        End SyncLock
    End Sub

End Class
