Imports System.IO
Imports HomeSeer.PluginSdk
Imports VALNEVIA
Imports Xunit

''' <summary>
''' Starts the plugin once for the test run, as HS4 would (the in-memory HomeSeer stand-in and the
''' plugin class on a new app folder), and waits until its start-up is complete. The plugin keeps its
''' state in modules, so every test that uses it runs in the "Plugin" collection, one after another.
''' </summary>
Public Class PluginFixture
    Implements IDisposable

    Public Const PluginName As String = "VALNEVIA"
    Public ReadOnly AppPath As String = Path.Combine(Path.GetTempPath(), "valnevia-test-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Hs As HsController
    Public ReadOnly Plugin As HS4Plugin

    Public Sub New()
        Directory.CreateDirectory(AppPath)
        Hs = New HsController(AppPath)
        Plugin = New HS4Plugin(Hs, PluginName)
        Hs.EventCallback = AddressOf Plugin.HsEvent
        Hs.AddPlugin(PluginName, Plugin)
        Plugin.InitIO()
        Assert.True(WaitFor(Function() MqttAppModule.gInitializationComplete, 60000), "start-up did not complete")
    End Sub

    ''' <summary>Polls a condition until it holds or the time runs out.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional milliseconds As Integer = 30000) As Boolean
        Dim dEnd As Date = Now.AddMilliseconds(milliseconds)
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        Loop While Now < dEnd
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.OnShutdown()
    End Sub

End Class

<CollectionDefinition("Plugin")>
Public Class PluginCollection
    Implements ICollectionFixture(Of PluginFixture)
End Class
