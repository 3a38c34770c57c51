Option Strict Off
Option Explicit On

''' <summary>
''' A WLED light reached through its "wled/..." topic on a broker. The work belongs to the WLED
''' job and throws NotImplementedException until then.
''' </summary>
Public Class WLED

    Private ReadOnly sTopic As String
    Private ReadOnly iBroker As Integer

    Public Sub New(ByVal topic As String, ByVal broker As Integer)
        sTopic = topic
        iBroker = broker
    End Sub

    ''' <summary>
    ''' Returns True when the command was handled here, so the generic device command is not sent.
    ''' </summary>
    Public Function WLEDCommand(ByVal iRef As Integer, ByVal sCommand As String) As Boolean
        Throw New NotImplementedException("WLED.WLEDCommand")
    End Function

    ''' <summary>
    ''' Returns True when the payload was handled here.
    ''' </summary>
    Public Function ProcessPayload(ByVal sPayload As String) As Boolean
        Throw New NotImplementedException("WLED.ProcessPayload")
    End Function

    Public Sub SendWLEDPlaylist(ByVal sPlaylist As String)
        Throw New NotImplementedException("WLED.SendWLEDPlaylist")
    End Sub

    Public Sub HandlePlaylist(ByVal sWLEDTopic As String)
        Throw New NotImplementedException("WLED.HandlePlaylist")
    End Sub

    Public Sub HandleScrollingText(ByVal sWLEDTopic As String)
        Throw New NotImplementedException("WLED.HandleScrollingText")
    End Sub

    Public Sub HandleColor()
        Throw New NotImplementedException("WLED.HandleColor")
    End Sub

    Public Sub CreateSegment()
        Throw New NotImplementedException("WLED.CreateSegment")
    End Sub

    Public Sub GetEffects(ByVal sIP As String, ByVal sSegments As String)
        Throw New NotImplementedException("WLED.GetEffects")
    End Sub

    Public Sub GetPalette(ByVal sIP As String, ByVal sSegments As String)
        Throw New NotImplementedException("WLED.GetPalette")
    End Sub

End Class
