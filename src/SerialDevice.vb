Option Strict Off
Option Explicit On

''' <summary>
''' One serial port, or a serial-over-IP address such as 192.168.1.21:6639, from the Local page's
''' serial table. The same class serves the code's Serial and SerialConnection. The settings are
''' kept here; the port work belongs to the serial job and throws NotImplementedException until
''' then.
''' </summary>
Class SerialDevice

    Private sRow As String = ""
    Private sPort As String = ""
    Private sBaud As String = ""
    Private sEOL As String = ""
    Private sRate As String = ""
    Private sDesiredOpen As String = ""
    Private sProtocol As String = ""
    Private sCredentials As String = ""
    Private sDecoder As String = ""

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
    ''' empty.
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
        sProtocol = a(6)
        sCredentials = a(7)
        sDecoder = a(8)
    End Sub

    Public Sub OpenPort(ByVal sPortName As String, ByVal iBaud As Integer)
        Throw New NotImplementedException("SerialDevice.OpenPort")
    End Sub

    Public Sub ClosePort()
        Throw New NotImplementedException("SerialDevice.ClosePort")
    End Sub

    ''' <summary>
    ''' Opens or closes the port for the Int32.MaxValue and Int32.MinValue control values.
    ''' </summary>
    Public Sub ManagePort(ByVal dValue As Double)
        Throw New NotImplementedException("SerialDevice.ManagePort")
    End Sub

    ''' <summary>
    ''' Checked once the plugin has started.
    ''' </summary>
    Public Sub Test()
        Throw New NotImplementedException("SerialDevice.Test")
    End Sub

    Public Sub SendText(ByVal sText As String)
        Throw New NotImplementedException("SerialDevice.SendText")
    End Sub

    Public Sub SendJacuzzi(ByVal oMQTT As MqttReport, ByVal sCommand As String)
        Throw New NotImplementedException("SerialDevice.SendJacuzzi")
    End Sub

    Public Sub JacuzziReceive(ByVal sTopic As String, ByVal sPayload As String)
        Throw New NotImplementedException("SerialDevice.JacuzziReceive")
    End Sub

    Public Sub Shutdown()
        Throw New NotImplementedException("SerialDevice.Shutdown")
    End Sub

End Class
