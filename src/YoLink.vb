Option Strict Off
Option Explicit On

''' <summary>
''' The YoLink cloud account. The account work belongs to the YoLink job and throws
''' NotImplementedException until then.
''' </summary>
Public Class YoLink

    Private bAuthorized As Boolean = False

    Public Sub New()
    End Sub

    ''' <summary>
    ''' True once an access token has been obtained for the account.
    ''' </summary>
    Public ReadOnly Property Authorized As Boolean
        Get
            Return bAuthorized
        End Get
    End Property

    ''' <summary>
    ''' sMessage is the control string for ":message" sources and empty for the others.
    ''' </summary>
    Public Sub Command(ByVal sSource As String, ByVal nValue As Double, ByVal sMessage As String)
        Throw New NotImplementedException("YoLink.Command")
    End Sub

    Public Sub GetAccessToken(ByVal sToken As String)
        Throw New NotImplementedException("YoLink.GetAccessToken")
    End Sub

    Public Sub SendYoLinkQR()
        Throw New NotImplementedException("YoLink.SendYoLinkQR")
    End Sub

    Public Sub SyncAccount()
        Throw New NotImplementedException("YoLink.SyncAccount")
    End Sub

    Public Sub Reconnect()
        Throw New NotImplementedException("YoLink.Reconnect")
    End Sub

    Public Sub Disconnect()
        Throw New NotImplementedException("YoLink.Disconnect")
    End Sub

    Public Sub Shutdown()
        Throw New NotImplementedException("YoLink.Shutdown")
    End Sub

End Class
