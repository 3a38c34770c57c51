' Stand-in for an Ecowitt GW1000/GW2000 weather gateway: its "customized" upload to a receiver of the user's choosing.
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A gateway with its sensor readings. Upload posts them, form encoded and PASSKEY first, to
''' /data/report/ on the receiver, as the gateway does on each upload interval; the receiver
''' answers nothing, so the request ends by closing the sending side. With an interval the
''' gateway uploads by itself.
''' </summary>
Public Class EcowittGateway
    Implements IDisposable

    ''' <summary>The readings sent, in order (e.g. tempf, humidity, windspeedmph).</summary>
    Public ReadOnly Readings As New List(Of KeyValuePair(Of String, String))
    Public ReadOnly PassKey As String
    Public Property Host As String
    Public Property Port As Integer
    Public Property Uploads As Integer

    Private ReadOnly oTimer As Timers.Timer

    Public Sub New(sHost As String, iPort As Integer, sPassKey As String, Optional iIntervalSeconds As Integer = 0)
        Host = sHost
        Port = iPort
        PassKey = sPassKey
        If iIntervalSeconds > 0 Then
            oTimer = New Timers.Timer(iIntervalSeconds * 1000) With {.AutoReset = True}
            AddHandler oTimer.Elapsed, Sub() Upload()
            oTimer.Start()
        End If
    End Sub

    Public Sub SetReading(sKey As String, sValue As String)
        SyncLock Readings
            Dim i As Integer = Readings.FindIndex(Function(kv) kv.Key = sKey)
            If i < 0 Then Readings.Add(New KeyValuePair(Of String, String)(sKey, sValue)) Else Readings(i) = New KeyValuePair(Of String, String)(sKey, sValue)
        End SyncLock
    End Sub

    ''' <summary>One upload; False when the receiver can't be reached.</summary>
    Public Function Upload() As Boolean
        Dim sb As New StringBuilder("PASSKEY=" & Uri.EscapeDataString(PassKey))
        sb.Append("&stationtype=GW1000B_V1.7.3&dateutc=" & Uri.EscapeDataString(DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        SyncLock Readings
            For Each kv As KeyValuePair(Of String, String) In Readings
                sb.Append("&" & kv.Key & "=" & Uri.EscapeDataString(kv.Value))
            Next
        End SyncLock
        sb.Append("&freq=915M&model=GW1000_Pro")
        Dim bBody As Byte() = Encoding.ASCII.GetBytes(sb.ToString)
        Dim sHead As String = "POST /data/report/ HTTP/1.1" & vbCrLf & "Host: " & Host & ":" & Port & vbCrLf &
            "Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Try
            Using oClient As New TcpClient(Host, Port)
                Dim oStream As NetworkStream = oClient.GetStream()
                Dim bHead As Byte() = Encoding.ASCII.GetBytes(sHead)
                oStream.Write(bHead, 0, bHead.Length)
                oStream.Write(bBody, 0, bBody.Length)
                oClient.Client.Shutdown(SocketShutdown.Send)
                Dim bAnswer(1023) As Byte
                While oStream.Read(bAnswer, 0, bAnswer.Length) > 0
                End While
            End Using
            Uploads += 1
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If oTimer IsNot Nothing Then oTimer.Dispose()
    End Sub

End Class
