Option Strict Off
Option Explicit On

''' <summary>
''' One Hydrawise account (user name and password) with its controllers. The account work belongs
''' to the Hydrawise job and throws NotImplementedException until then.
''' </summary>
Class Hydrawise

    Private ReadOnly sUsername As String
    Private ReadOnly sPassword As String
    Private ReadOnly lstControllerNames As New List(Of String)

    Public Sub New(ByVal username As String, ByVal password As String)
        sUsername = username
        sPassword = password
    End Sub

    ''' <summary>
    ''' Names of the account's controllers; sources of a controller start with
    ''' "Hydrawise/" and its name. Empty until the account has been read.
    ''' </summary>
    Public ReadOnly Property ControllerNames As List(Of String)
        Get
            Return lstControllerNames
        End Get
    End Property

    ''' <summary>
    ''' The zone flow chart of the last iDays days, drawn with oChart; returns the chart html.
    ''' </summary>
    Public Function HydrawiseChart(ByVal iDays As Integer, ByVal oChart As Charting) As String
        Throw New NotImplementedException("Hydrawise.HydrawiseChart")
    End Function

    Public Sub SendHydrawiseCommand(ByVal sSource As String, ByVal nValue As Double)
        Throw New NotImplementedException("Hydrawise.SendHydrawiseCommand")
    End Sub

    Public Sub Shutdown()
        Throw New NotImplementedException("Hydrawise.Shutdown")
    End Sub

End Class
