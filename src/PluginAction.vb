Option Strict Off
Option Explicit On

''' <summary>
''' One action on a HomeSeer plugin (enable, disable, restart) or the reading of HomeSeer's plugin
''' list. Each new action takes the next gPluginActionId, so its key in PluginActionList is
''' gPluginActionId - 1 right after it is made. The work belongs to the plugin-action job and
''' throws NotImplementedException until then.
''' </summary>
Public Class PluginAction

    Private ReadOnly iId As Integer

    Public Sub New(ByVal id As Integer)
        iId = id
        gPluginActionId = id + 1
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return iId
        End Get
    End Property

    Public Sub PluginEnable(ByVal sPlugin As String)
        Throw New NotImplementedException("PluginAction.PluginEnable")
    End Sub

    Public Sub PluginDisable(ByVal sPlugin As String)
        Throw New NotImplementedException("PluginAction.PluginDisable")
    End Sub

    Public Sub PluginRestart(ByVal sPlugin As String)
        Throw New NotImplementedException("PluginAction.PluginRestart")
    End Sub

    Public Sub GetHSPluginList()
        Throw New NotImplementedException("PluginAction.GetHSPluginList")
    End Sub

End Class
