' Builds the HTML input controls for one row of a settings table, covering Espresense device
' options and serial or network port settings, and adds a Network helper that finds unused local
' ports. Every control id is MyPageId plus a one-letter field code plus the row index, so row 3's
' baud box gets MyPageId & "F3". The codes are case-sensitive, so "G" (end-of-line) and "g"
' (protocol) stay distinct. Each builder passes its id, current value and tooltip to a Jui helper
' along with LOCAL_HTML.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.HttpUtility
Imports MQTTnet.Protocol
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Server
Imports System.Security.Cryptography
Imports System.IdentityModel
Imports System.IdentityModel.Tokens
Imports System.IdentityModel.Tokens.Jwt
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq


Partial Class LocalASP



    ''' <summary>
    ''' Row iRow's gain box has the id MyPageId &amp; "Y" &amp; iRow. It shows the number's ToString
    ''' text in a box sized "5".
    ''' </summary>
    Private Function EspresenseTxGainEntry(iRow As Integer, nGain As Double) As String
        EspresenseTxGainEntry = JuiTextBox(MyPageId & "Y" & iRow.ToString, nGain.ToString, "5", "Multiplier to be applied to distance measurement from Espresense Device to account for variation in Tx power of the Device.  Value > 1.0 will increase the distance that is being reported by Espresense, which implies a higher Tx Power for the Device than a nominal bluetooth beacon.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' The three checkboxes below use the codes "X", "Z" and lower-case "a", so none of a row's
    ''' flags share an id.
    ''' </summary>
    Private Function EspresenseAssociateEntry(iRow As Integer, bAsssociated As Boolean) As String
        EspresenseAssociateEntry = JuiCheckbox(MyPageId & "X" & iRow.ToString, "", bAsssociated, "Check to create a HS Device Feature for this Espresense Device", LOCAL_HTML)
    End Function

    Private Function EspresenseSqliteEntry(iRow As Integer, bAsssociated As Boolean) As String
        EspresenseSqliteEntry = JuiCheckbox(MyPageId & "Z" & iRow.ToString, "", bAsssociated, "Check to collect room assignment changes in SQLite database for later viewing or charting", LOCAL_HTML)
    End Function

    Private Function EspresenseInfluxDBEntry(iRow As Integer, bAsssociated As Boolean) As String
        EspresenseInfluxDBEntry = JuiCheckbox(MyPageId & "a" & iRow.ToString, "", bAsssociated, "Check to collect room assignment changes network long term database for later viewing or chartin", LOCAL_HTML)
    End Function


    ''' <summary>
    ''' The port text is shown as given. The tooltip tells users to omit the COM or /dev/ttyUSB
    ''' prefix, or to enter host:port instead.
    ''' </summary>
    Private Function SerialPortEntry(iRow As Integer, sPort As String) As String
        SerialPortEntry = JuiTextBox(MyPageId & "E" & iRow.ToString, sPort, "15", "Exclude the prefix.  The plugin will prefix with COM for Windows and /dev/ttyUSB for Linux.  Alternately enter the full IP and port such as 192.168.0.2:1234 for a raw network connection.", LOCAL_HTML)
    End Function

    Private Function SerialBaudEntry(iRow As Integer, sBaud As String) As String
        SerialBaudEntry = JuiTextBox(MyPageId & "F" & iRow.ToString, sBaud, "5", "e.g. 9600.  Other properties will be N,8,1.  If IP is used for the port then the baud entry is ignored.  It must be set manually in the IP/Serial device.", LOCAL_HTML)
    End Function


    Private Function SerialEOLEntry(iRow As Integer, sEOL As String) As String
        SerialEOLEntry = JuiTextBox(MyPageId & "G" & iRow.ToString, sEOL, "5", "Byte that Is used To terminate a line Or messages.  Default Is 10 (Line Feed). Blank indicates to use 3 second without additional bytes.", LOCAL_HTML)
    End Function


    Private Function SerialRateEntry(iRow As Integer, sRate As String) As String
        SerialRateEntry = JuiTextBox(MyPageId & "H" & iRow.ToString, sRate, "15", "Minimum number of milliseconds between messages sent on the serial port.  Used to limit low bandwidth links.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' sProtocol holds a list index, not a name: "0" selects Raw, "1" Telnet and "2" SSH. CInt
    ''' throws on text that is not a number, such as an empty string.
    ''' </summary>
    Private Function SerialProtocolEntry(iRow As Integer, sProtocol As String) As String
        Dim Entries() As String = {"Raw", "Telnet", "SSH"}
        SerialProtocolEntry = JuiDropdown(MyPageId & "g" & iRow.ToString, Entries, CInt(sProtocol), "Select protocol layer on serial transport.", LOCAL_HTML)
    End Function

    Private Function SerialCredentialsEntry(iRow As Integer, sUserPass As String) As String
        SerialCredentialsEntry = JuiPassword(MyPageId & "h" & iRow.ToString, sUserPass, "15", "Login credentials in the form username:password.  Leave blank if login not required.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' Unlike the protocol, the decoder is stored by name and mapped to its position in Entries.
    ''' Any name that matches no case, including an empty one, selects 0, "None".
    ''' </summary>
    Private Function SerialDecoderEntry(iRow As Integer, sDecoder As String) As String
        Dim Entries() As String = {"None", "LD2410C", "HEX", "Jacuzzi"}
        Dim iValue As Integer
        Select Case sDecoder
            Case "LD2410C"
                iValue = 1
            Case "HEX"
                iValue = 2
            Case "Jacuzzi"
                iValue = 3
            Case Else
                iValue = 0
        End Select
        SerialDecoderEntry = JuiDropdown(MyPageId & "q" & iRow.ToString, Entries, iValue, "Select decoder to convert the serial stream.", LOCAL_HTML)
    End Function

End Class


Public Class Network

    ''' <summary>
    ''' Up to iCount free ports, counting up from iStartPort. A port is free when no TCP connection or
    ''' listener and no UDP listener on this computer uses it. The list is empty when none is found
    ''' below 65536.
    ''' </summary>
    Public Shared Function GetAvailablePort(ByVal iStartPort As Integer, ByVal iCount As Integer) As List(Of Integer)
        Dim lstPorts As New List(Of Integer)
        ' This is a set because the same port can show up in more than one of the three lists
        ' below.
        Dim usedPorts As New HashSet(Of Integer)
        Dim oProperties As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        ' Only the local end of each connection counts, because the remote port is on another
        ' machine.
        For Each oConnection As System.Net.NetworkInformation.TcpConnectionInformation In oProperties.GetActiveTcpConnections()
            usedPorts.Add(oConnection.LocalEndPoint.Port)
        Next
        For Each oEndPoint As System.Net.IPEndPoint In oProperties.GetActiveTcpListeners()
            usedPorts.Add(oEndPoint.Port)
        Next
        For Each oEndPoint As System.Net.IPEndPoint In oProperties.GetActiveUdpListeners()
            usedPorts.Add(oEndPoint.Port)
        Next
        ' Clamping keeps the scan from starting at 0 or at a negative number.
        If iStartPort < 1 Then iStartPort = 1
        For iPort As Integer = iStartPort To 65535
            ' The count is checked before each add, so the scan stops as soon as iCount ports are
            ' found. An iCount of 0 or less returns an empty list at once. For start 8080 and
            ' count 2 with only 8080 in use, the result is 8081 and 8082.
            If lstPorts.Count >= iCount Then Exit For
            If Not usedPorts.Contains(iPort) Then lstPorts.Add(iPort)
        Next
        ' Ports come back in ascending order, none lower than iStartPort after clamping.
        Return lstPorts
    End Function

End Class
