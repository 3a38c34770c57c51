Option Strict Off
Option Explicit On

''' <summary>
''' One action on a HomeSeer plugin (enable, disable, restart) or the reading of HomeSeer's plugin
''' list. Each new action takes the next gPluginActionId, so its key in PluginActionList is
''' gPluginActionId - 1 right after it is made. HomeSeer does the work; the action leaves
''' PluginActionList once it has been handed over.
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
        Done("Enable", sPlugin, hs.EnablePlugin(sPlugin))
    End Sub

    Public Sub PluginDisable(ByVal sPlugin As String)
        Done("Disable", sPlugin, hs.DisablePlugin(sPlugin))
    End Sub

    Public Sub PluginRestart(ByVal sPlugin As String)
        Done("Restart", sPlugin, hs.RestartPlugin(sPlugin))
    End Sub

    ''' <summary>
    ''' Fills PluginIndex with HomeSeer's plugins, each name with its state. GetPluginCpuUse lists
    ''' those that are not monitored as HSPI_ processes.
    ''' </summary>
    Public Sub GetHSPluginList()
        Dim dPlugins As Generic.Dictionary(Of String, String) = hs.GetPluginList()
        PluginIndex.Clear()
        For Each kvp As Generic.KeyValuePair(Of String, String) In dPlugins
            PluginIndex(kvp.Key) = kvp.Value
        Next
        PluginActionList.Remove(iId)
    End Sub

    Private Sub Done(ByVal sAction As String, ByVal sPlugin As String, ByVal bResult As Boolean)
        If Not bResult Then hsWritelog(PLUGIN_NAME, "Plugin " & sAction & " of " & sPlugin & " was not accepted by HomeSeer")
        PluginActionList.Remove(iId)
    End Sub

End Class
