' Stand-in for an 8-relay, 8-input IP relay board: relay.cgi and state.cgi over HTTP, L<n>, D<n> and DUMP over TCP.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Relays 1-8 switch on relay.cgi?relayon&lt;n&gt;=on / relayoff&lt;n&gt;=off or the TCP commands L&lt;n&gt; and
''' D&lt;n&gt;; state.cgi and DUMP report relays and inputs. The inputs are set from outside (Inputs).
''' </summary>
Public Class RelayBoard
    Implements IDisposable

    Public ReadOnly Relays(7) As Boolean
    Public ReadOnly Inputs(7) As Boolean
    ''' <summary>The commands received, in order, as "http relayon3=on" or "tcp L3".</summary>
    Public ReadOnly Commands As New List(Of String)

    Private ReadOnly oHttp As SmallHttp
    Private ReadOnly oListener As TcpListener

    Public Sub New(sAddress As String, iHttpPort As Integer, iTcpPort As Integer)
        oHttp = New SmallHttp(sAddress, iHttpPort, AddressOf Http)
        oListener = New TcpListener(IPAddress.Parse(sAddress), iTcpPort)
        oListener.Start()
        Dim oThread As New Thread(AddressOf AcceptTcp) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Private Function Http(sMethod As String, sPath As String, sBody As String) As String
        Dim iQuery As Integer = sPath.IndexOf("?"c)
        Dim sPage As String = If(iQuery < 0, sPath, sPath.Substring(0, iQuery))
        Dim sQuery As String = If(iQuery < 0, "", sPath.Substring(iQuery + 1))
        SyncLock Relays
            If sPage = "/relay.cgi" Then
                Commands.Add("http " & sQuery)
                For Each sPair As String In sQuery.Split("&"c)
                    Dim oMatch = RegularExpressions.Regex.Match(sPair, "^relay(on|off)(\d)=")
                    If oMatch.Success Then Relays(CInt(oMatch.Groups(2).Value) - 1) = (oMatch.Groups(1).Value = "on")
                Next
                ' The board's page shows one lamp image per relay.
                Dim sb As New StringBuilder("<html><body>")
                For i As Integer = 0 To 7
                    sb.Append("Relay" & (i + 1) & " <img src=""light" & If(Relays(i), "on", "off") & ".gif""><br>")
                Next
                Return sb.Append("</body></html>").ToString
            ElseIf sPage = "/state.cgi" Then
                Return "{""output"":""" & Bits(Relays) & """,""input"":""" & Bits(Inputs) & """}"
            End If
        End SyncLock
        Return Nothing
    End Function

    Private Sub AcceptTcp()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() AnswerTcp(oClient))
            Loop
        Catch
        End Try
    End Sub

    Private Sub AnswerTcp(oClient As TcpClient)
        Try
            Using oClient
                Dim oStream = oClient.GetStream()
                Dim aBuffer(255) As Byte
                Dim n As Integer = oStream.Read(aBuffer, 0, aBuffer.Length)
                Dim sCommand As String = Encoding.ASCII.GetString(aBuffer, 0, n).Trim
                Dim sReply As String = ""
                SyncLock Relays
                    Commands.Add("tcp " & sCommand)
                    If sCommand = "DUMP" Then
                        Dim sb As New StringBuilder
                        For i As Integer = 0 To 7
                            sb.Append("Relay" & If(Relays(i), "on ", "off "))
                        Next
                        For i As Integer = 0 To 7
                            sb.Append(If(Inputs(i), "IH ", "IL "))
                        Next
                        sReply = sb.ToString
                    ElseIf sCommand.Length = 2 AndAlso (sCommand(0) = "L"c OrElse sCommand(0) = "D"c) AndAlso Char.IsDigit(sCommand(1)) Then
                        Dim i As Integer = CInt(sCommand.Substring(1)) - 1
                        Relays(i) = (sCommand(0) = "L"c)
                        sReply = "Relay" & If(Relays(i), "on ", "off ") & (i + 1)
                    End If
                End SyncLock
                Dim aReply() As Byte = Encoding.ASCII.GetBytes(sReply)
                oStream.Write(aReply, 0, aReply.Length)
            End Using
        Catch
        End Try
    End Sub

    Private Shared Function Bits(a() As Boolean) As String
        Return String.Concat(a.Select(Function(b) If(b, "1", "0")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oHttp.Dispose()
        oListener.Stop()
    End Sub

End Class
