Imports System.IO
Imports VALNEVIA
Imports Xunit

<Collection("Plugin")>
Public Class StartTests

    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub StartRegistersPagesAndAnswersItsName()
        Dim oPages = F.Hs.GetFeaturePages().Select(Function(p) p.PageFilename).ToList
        Assert.Contains("MQTT.html", oPages)
        Assert.Contains("Local.html", oPages)
        Assert.Contains("Cloud.html", oPages)
        Assert.Equal(PluginFixture.PluginName, F.Plugin.PluginFunction("Name", {}))
        Assert.True(File.Exists(Path.Combine(F.AppPath, "Config", MqttAppModule.MQTT_INI_FILE)))
    End Sub

End Class
