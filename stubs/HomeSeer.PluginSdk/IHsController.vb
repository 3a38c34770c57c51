' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
Imports System.Collections.Generic
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Energy
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging

Namespace HomeSeer.PluginSdk

    ''' <summary>
    ''' The HomeSeer host as the plugin sees it (MqttAppModule.hs). Only the members the plugin calls,
    ''' in the forms it calls them. HsController is the in-memory HomeSeer that implements it.
    ''' </summary>
    Public Interface IHsController

        ' ---- devices and features ----
        Function CreateDevice(deviceData As NewDeviceData) As Integer
        Function CreateFeatureForDevice(featureData As NewFeatureData) As Integer
        Function DoesRefExist(devOrFeatRef As Integer) As Boolean
        ''' <summary>True for a device (a root), False for a feature or a ref that does not exist.</summary>
        Function IsRefDevice(devOrFeatRef As Integer) As Boolean
        Function GetDeviceByRef(devRef As Integer) As HsDevice
        Function GetFeatureByRef(featRef As Integer) As HsFeature
        ''' <summary>The first feature (or device) whose Address is the one given, else Nothing.</summary>
        Function GetFeatureByAddress(address As String) As HsFeature
        ''' <summary>Every ref, devices and features.</summary>
        Function GetAllRefs() As List(Of Integer)
        ''' <summary>The refs of the devices only.</summary>
        Function GetAllDeviceRefs() As List(Of Integer)
        Function DeleteDevice(devRef As Integer) As Boolean
        Function DeleteFeature(featRef As Integer) As Boolean
        Function GetPropertyByRef(devOrFeatRef As Integer, [property] As EProperty) As Object
        Function UpdatePropertyByRef(devOrFeatRef As Integer, [property] As EProperty, value As Object) As Boolean

        ' ---- values and strings ----
        Function UpdateFeatureValueByRef(featRef As Integer, value As Double) As Boolean
        Function UpdateFeatureValueStringByRef(featRef As Integer, value As String) As Boolean
        ''' <summary>Sets the value as a control from HomeSeer would.</summary>
        Function SendControlForFeatureByValue(devOrFeatRef As Integer, value As Double) As Boolean

        ' ---- status controls ----
        Function AddStatusControlToFeature(featRef As Integer, statusControl As StatusControl) As Boolean
        Sub ClearStatusControlsByRef(devOrFeatRef As Integer)
        Function DeleteStatusControlByValue(devOrFeatRef As Integer, value As Double) As Boolean
        Function GetStatusControlCollectionByRef(devOrFeatRef As Integer) As StatusControlCollection
        Function GetStatusControlsByRef(devOrFeatRef As Integer) As List(Of StatusControl)
        Function GetStatusControlForValue(devOrFeatRef As Integer, value As Double) As StatusControl

        ' ---- status graphics ----
        Function AddStatusGraphicToFeature(featRef As Integer, statusGraphic As StatusGraphic) As Boolean
        Sub ClearStatusGraphicsByRef(devOrFeatRef As Integer)
        Function GetStatusGraphicsByRef(devOrFeatRef As Integer) As List(Of StatusGraphic)
        Function GetStatusGraphicCountByRef(devOrFeatRef As Integer) As Integer
        Function GetStatusGraphicForValue(devOrFeatRef As Integer, value As Double) As StatusGraphic

        ' ---- INI files under <app>/Config ----
        Function GetINISetting(sectionName As String, key As String, defaultVal As String, fileName As String) As String
        Sub SaveINISetting(sectionName As String, key As String, value As String, fileName As String)
        Function GetIniSection(section As String, fileName As String) As Dictionary(Of String, String)
        Sub ClearIniSection(sectionName As String, fileName As String)

        ' ---- the host ----
        Function GetAppPath() As String
        Sub WriteLog(logType As ELogType, message As String, pluginName As String, color As String)
        Sub RegisterEventCB(evType As Constants.HSEvent, pluginId As String)
        Function RegisterFeaturePage(pluginId As String, pageFilename As String, linkText As String) As Boolean
        Function RunScriptFunc(scr As String, func As String, param As Object, wait As Boolean, singleInstance As Boolean) As Object
        Function PluginFunction(plugin As String, procName As String, params As Object()) As Object

        ' ---- the plugins ----
        ''' <summary>HomeSeer's plugins by name, each with its state ("Enabled" or "Disabled").</summary>
        Function GetPluginList() As Dictionary(Of String, String)
        ''' <summary>False for a plugin HomeSeer does not have.</summary>
        Function EnablePlugin(pluginId As String) As Boolean
        Function DisablePlugin(pluginId As String) As Boolean
        Function RestartPlugin(pluginId As String) As Boolean

        ' ---- plugin triggers ----
        Function GetTriggersByType(pluginId As String, triggerNumber As Integer) As TrigActInfo()
        Sub TriggerFire(pluginId As String, trigInfo As TrigActInfo)

        ' ---- energy ----
        Function Energy_SetEnergyDevice(devRef As Integer, deviceType As Constants.enumEnergyDevice) As Boolean
        Function Energy_AddData(devRef As Integer, data As EnergyData) As Boolean

    End Interface

End Namespace
