' Stand-in for the LAN devices that send UDP datagrams or TCP lines to the Cloud page's UDP and TCP In rows, which can't be had here.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module Peer

    ''' <summary>Sends one datagram to host:port.</summary>
    Public Sub SendUdp(sHost As String, iPort As Integer, sText As String)
        Using o As New UdpClient()
            Dim ab() As Byte = Encoding.UTF8.GetBytes(sText)
            o.Send(ab, ab.Length, sHost, iPort)
        End Using
    End Sub

    ''' <summary>
    ''' Sends one line to host:port and returns the line the listener answers within the wait
    ''' ("" when none).
    ''' </summary>
    Public Function SendTcpLine(sHost As String, iPort As Integer, sText As String, Optional iWaitMs As Integer = 2000) As String
        Using o As New TcpClient(sHost, iPort)
            Dim oStream As NetworkStream = o.GetStream()
            Dim ab() As Byte = Encoding.UTF8.GetBytes(sText & vbCrLf)
            oStream.Write(ab, 0, ab.Length)
            oStream.ReadTimeout = iWaitMs
            Try
                Return New IO.StreamReader(oStream, Encoding.UTF8).ReadLine()
            Catch ex As IO.IOException
                Return ""
            End Try
        End Using
    End Function

End Module
