' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Energy
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging

Namespace HomeSeer.PluginSdk

    ''' <summary>
    ''' A plain in-memory HomeSeer for one plugin process. Devices and features, with their refs and
    ''' the last ref used, are loaded from &lt;appPath&gt;/Config/devices.bin when the controller is
    ''' created and written there by SaveDevices, which the host calls at shutdown. INI files are read
    ''' and written for real under &lt;appPath&gt;/Config. What the plugin does to the host (log lines,
    ''' fired triggers, registered pages, script calls, energy data) is kept for the host to read.
    ''' Value, string and log events reach EventCallback for the event types the plugin registered
    ''' with RegisterEventCB, in order, on a thread of the controller.
    ''' </summary>
    Public Class HsController
        Implements IHsController

        ''' <summary>One page registered with RegisterFeaturePage.</summary>
        Public Class FeaturePage
            Public Property PluginId As String
            Public Property PageFilename As String
            Public Property LinkText As String
        End Class

        ''' <summary>One trigger added with AddTrigger, or one TriggerFire call (TriggerNumber 0 if not added).</summary>
        Public Class PluginTrigger
            Public Property PluginId As String
            Public Property TriggerNumber As Integer
            Public Property Trigger As TrigActInfo
            Public Property Time As Date
        End Class

        ''' <summary>One RunScriptFunc call.</summary>
        Public Class ScriptCall
            Public Property Script As String
            Public Property Func As String
            Public Property Param As Object
        End Class

        ' The log keeps the newest lines only, so a long run does not grow without end.
        Private Const MAX_LOG_LINES As Integer = 10000

        Private ReadOnly sAppPath As String
        Private ReadOnly oLock As New Object
        Private ReadOnly oIniLock As New Object

        Private ReadOnly lLog As New List(Of String)
        Private ReadOnly lPages As New List(Of FeaturePage)
        Private ReadOnly lFired As New List(Of PluginTrigger)
        Private ReadOnly lScriptCalls As New List(Of ScriptCall)
        Private ReadOnly lTriggers As New List(Of PluginTrigger)
        Private ReadOnly hEvents As New HashSet(Of Constants.HSEvent)
        Private ReadOnly dEnergyDevices As New Dictionary(Of Integer, Constants.enumEnergyDevice)
        Private ReadOnly lEnergyData As New List(Of EnergyData)
        Private ReadOnly dPlugins As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly hDisabled As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly dItems As New Dictionary(Of Integer, HsFeature)
        Private iLastRef As Integer = 0

        Private ReadOnly qEvents As New Queue(Of KeyValuePair(Of Constants.HSEvent, Object()))
        Private oEventThread As Threading.Thread
        Private bDelivering As Boolean
        ' Set on the event thread while the plugin handles a LOG event.
        <ThreadStatic> Private Shared bInLogEvent As Boolean

        ''' <summary>
        ''' appPath is HomeSeer's folder: GetAppPath returns it and the INI files live in its Config
        ''' folder, which is created when missing. The devices saved there before are loaded.
        ''' </summary>
        Public Sub New(appPath As String)
            sAppPath = appPath.TrimEnd("/"c, "\"c)
            Directory.CreateDirectory(ConfigPath)
            If File.Exists(DevicesPath) Then
                Using oFile As FileStream = File.OpenRead(DevicesPath)
                    Dim oSaved As Object() = CType(New BinaryFormatter().Deserialize(oFile), Object())
                    iLastRef = CInt(oSaved(0))
                    dItems = CType(oSaved(1), Dictionary(Of Integer, HsFeature))
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The plugin's HSEvent(EventType, parms). Set it once the plugin object exists. Parameters:
        ''' VALUE_CHANGE / VALUE_SET {type, address, new value, old value, ref};
        ''' STRING_CHANGE {type, address, new string, ref}; LOG {type, time, from, message, color}.
        ''' </summary>
        Public Property EventCallback As Action(Of Constants.HSEvent, Object())

        ''' <summary>
        ''' Optional: a control sent with SendControlForFeatureByValue for a feature whose Interface
        ''' is a plugin goes here (ref, value) instead of setting the value, as HS sends it to that
        ''' plugin's SetIOMulti. Without it, or for a feature of no plugin, the value is set.
        ''' </summary>
        Public Property ControlCallback As Action(Of Integer, Double)

        ''' <summary>Optional: runs RunScriptFunc (script, function, parameter) and gives its result.</summary>
        Public Property ScriptFunction As Func(Of String, String, Object, Object)

        Public ReadOnly Property ConfigPath As String
            Get
                Return Path.Combine(sAppPath, "Config")
            End Get
        End Property

        Private ReadOnly Property DevicesPath As String
            Get
                Return Path.Combine(ConfigPath, "devices.bin")
            End Get
        End Property

#Region "Host side"

        ''' <summary>The log lines so far, oldest first ("yyyy-MM-dd HH:mm:ss type from message").</summary>
        Public Function GetLog() As List(Of String)
            SyncLock lLog
                Return New List(Of String)(lLog)
            End SyncLock
        End Function

        Public Function GetFeaturePages() As List(Of FeaturePage)
            SyncLock oLock
                Return New List(Of FeaturePage)(lPages)
            End SyncLock
        End Function

        Public Function GetFiredTriggers() As List(Of PluginTrigger)
            SyncLock oLock
                Return New List(Of PluginTrigger)(lFired)
            End SyncLock
        End Function

        Public Function GetScriptCalls() As List(Of ScriptCall)
            SyncLock oLock
                Return New List(Of ScriptCall)(lScriptCalls)
            End SyncLock
        End Function

        ''' <summary>
        ''' An event trigger of a plugin, as HS keeps it from the event set-up: GetTriggersByType(pluginId,
        ''' triggerNumber) returns it.
        ''' </summary>
        Public Sub AddTrigger(pluginId As String, triggerNumber As Integer, trigInfo As TrigActInfo)
            SyncLock oLock
                lTriggers.Add(New PluginTrigger With {.PluginId = pluginId, .TriggerNumber = triggerNumber, .Trigger = trigInfo, .Time = Now})
            End SyncLock
        End Sub

        Public Sub ClearTriggers()
            SyncLock oLock
                lTriggers.Clear()
            End SyncLock
        End Sub

        ''' <summary>A running plugin that PluginFunction can reach by name (its PluginFunction(proc, parms)).</summary>
        Public Sub AddPlugin(pluginId As String, plugin As Object)
            SyncLock oLock
                dPlugins(pluginId) = plugin
            End SyncLock
        End Sub

        ''' <summary>Writes every device and feature and the last ref used to Config/devices.bin, as HS keeps them in its database.</summary>
        Public Sub SaveDevices()
            SyncLock oLock
                Using oFile As FileStream = File.Create(DevicesPath)
                    Call New BinaryFormatter().Serialize(oFile, New Object() {iLastRef, dItems})
                End Using
            End SyncLock
        End Sub

        Public Function GetEnergyDevices() As Dictionary(Of Integer, Constants.enumEnergyDevice)
            SyncLock oLock
                Return New Dictionary(Of Integer, Constants.enumEnergyDevice)(dEnergyDevices)
            End SyncLock
        End Function

        Public Function GetEnergyData() As List(Of EnergyData)
            SyncLock oLock
                Return New List(Of EnergyData)(lEnergyData)
            End SyncLock
        End Function

#End Region

#Region "Host"

        Public Function GetAppPath() As String Implements IHsController.GetAppPath
            Return sAppPath
        End Function

        Public Sub WriteLog(logType As ELogType, message As String, pluginName As String, color As String) Implements IHsController.WriteLog
            AddLog(logType.ToString, pluginName, message, color)
        End Sub

        Private Sub AddLog(sType As String, sFrom As String, sMessage As String, sColor As String)
            Dim dNow As Date = Now
            Dim sLine As String = dNow.ToString("yyyy-MM-dd HH:mm:ss") & " " & sType & " " & sFrom & " " & sMessage
            SyncLock lLog
                lLog.Add(sLine)
                If lLog.Count > MAX_LOG_LINES Then lLog.RemoveRange(0, lLog.Count - MAX_LOG_LINES)
            End SyncLock
            Console.WriteLine(sLine)
            ' A log line written while the plugin handles a LOG event raises no further LOG event.
            If bInLogEvent Then Exit Sub
            RaiseHsEvent(Constants.HSEvent.LOG, {Constants.HSEvent.LOG, dNow.ToString("yyyy-MM-dd HH:mm:ss"), sFrom, sMessage, If(sColor, "")})
        End Sub

        Public Sub RegisterEventCB(evType As Constants.HSEvent, pluginId As String) Implements IHsController.RegisterEventCB
            SyncLock oLock
                hEvents.Add(evType)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Queues the event if the plugin registered evType. One worker thread hands the queued events
        ''' to EventCallback in order, apart from the thread that changed the value, as HS calls a
        ''' plugin's HSEvent from its own side.
        ''' </summary>
        Private Sub RaiseHsEvent(evType As Constants.HSEvent, parms As Object())
            SyncLock oLock
                If Not hEvents.Contains(evType) Then Exit Sub
            End SyncLock
            SyncLock qEvents
                qEvents.Enqueue(New KeyValuePair(Of Constants.HSEvent, Object())(evType, parms))
                If oEventThread Is Nothing Then
                    oEventThread = New Threading.Thread(AddressOf EventWorker) With {.IsBackground = True, .Name = "HsController events"}
                    oEventThread.Start()
                End If
                Threading.Monitor.PulseAll(qEvents)
            End SyncLock
        End Sub

        Private Sub EventWorker()
            Do
                Dim oEvent As KeyValuePair(Of Constants.HSEvent, Object())
                SyncLock qEvents
                    bDelivering = False
                    Threading.Monitor.PulseAll(qEvents)
                    While qEvents.Count = 0
                        Threading.Monitor.Wait(qEvents)
                    End While
                    oEvent = qEvents.Dequeue
                    bDelivering = True
                End SyncLock
                Dim oCallback As Action(Of Constants.HSEvent, Object()) = EventCallback
                If oCallback IsNot Nothing Then
                    bInLogEvent = (oEvent.Key = Constants.HSEvent.LOG)
                    Try
                        oCallback(oEvent.Key, oEvent.Value)
                    Catch ex As Exception
                        Console.WriteLine("HSEvent " & oEvent.Key.ToString & ": " & ex.Message)
                    End Try
                    bInLogEvent = False
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Waits until every event raised so far has been handed to EventCallback and handled; False
        ''' when that takes longer than timeoutMilliseconds.
        ''' </summary>
        Public Function WaitForEvents(timeoutMilliseconds As Integer) As Boolean
            Dim dEnd As Date = Now.AddMilliseconds(timeoutMilliseconds)
            SyncLock qEvents
                While qEvents.Count > 0 OrElse bDelivering
                    Dim iLeft As Integer = CInt((dEnd - Now).TotalMilliseconds)
                    If iLeft <= 0 Then Return False
                    Threading.Monitor.Wait(qEvents, iLeft)
                End While
            End SyncLock
            Return True
        End Function

        Public Function RegisterFeaturePage(pluginId As String, pageFilename As String, linkText As String) As Boolean Implements IHsController.RegisterFeaturePage
            SyncLock oLock
                lPages.RemoveAll(Function(p) p.PluginId = pluginId AndAlso p.PageFilename = pageFilename)
                lPages.Add(New FeaturePage With {.PluginId = pluginId, .PageFilename = pageFilename, .LinkText = linkText})
            End SyncLock
            Return True
        End Function

        Public Function RunScriptFunc(scr As String, func As String, param As Object, wait As Boolean, singleInstance As Boolean) As Object Implements IHsController.RunScriptFunc
            SyncLock oLock
                lScriptCalls.Add(New ScriptCall With {.Script = scr, .Func = func, .Param = param})
            End SyncLock
            Dim sParam As String = If(TypeOf param Is Array, String.Join(",", CType(param, Array).Cast(Of Object)), CStr(param))
            WriteLog(ELogType.Info, "Run script " & scr & " " & func & "(" & sParam & ")", "HomeSeer", "")
            Dim oScript As Func(Of String, String, Object, Object) = ScriptFunction
            If oScript Is Nothing Then Return Nothing
            Return oScript(scr, func, param)
        End Function

        ''' <summary>Calls PluginFunction(procName, params) of a plugin added with AddPlugin; throws for any other.</summary>
        Public Function PluginFunction(plugin As String, procName As String, params As Object()) As Object Implements IHsController.PluginFunction
            Dim oPlugin As Object = Nothing
            SyncLock oLock
                If plugin Is Nothing OrElse Not dPlugins.TryGetValue(plugin, oPlugin) OrElse hDisabled.Contains(plugin) Then
                    Throw New InvalidOperationException("Plugin " & plugin & " is not running")
                End If
            End SyncLock
            Return CallByName(oPlugin, "PluginFunction", CallType.Method, procName, params)
        End Function

        ''' <summary>The plugins added with AddPlugin; a disabled one stays in the list.</summary>
        Public Function GetPluginList() As Dictionary(Of String, String) Implements IHsController.GetPluginList
            SyncLock oLock
                Return dPlugins.Keys.ToDictionary(Function(k) k, Function(k) If(hDisabled.Contains(k), "Disabled", "Enabled"), StringComparer.OrdinalIgnoreCase)
            End SyncLock
        End Function

        ''' <summary>Marks the plugin enabled or disabled, as HS's plugin page does; a disabled plugin answers no PluginFunction.</summary>
        Private Function SetPluginState(pluginId As String, bEnabled As Boolean, sDone As String) As Boolean
            SyncLock oLock
                If pluginId Is Nothing OrElse Not dPlugins.ContainsKey(pluginId) Then Return False
                If bEnabled Then hDisabled.Remove(pluginId) Else hDisabled.Add(pluginId)
            End SyncLock
            AddLog(ELogType.Info.ToString, "Plugin", pluginId & " " & sDone, "")
            Return True
        End Function

        Public Function EnablePlugin(pluginId As String) As Boolean Implements IHsController.EnablePlugin
            Return SetPluginState(pluginId, True, "enabled")
        End Function

        Public Function DisablePlugin(pluginId As String) As Boolean Implements IHsController.DisablePlugin
            Return SetPluginState(pluginId, False, "disabled")
        End Function

        ''' <summary>The plugin process is not restarted here: it is logged and the plugin is enabled.</summary>
        Public Function RestartPlugin(pluginId As String) As Boolean Implements IHsController.RestartPlugin
            Return SetPluginState(pluginId, True, "restarted")
        End Function

#End Region

#Region "Devices and features"

        ' Every ref is kept as an HsFeature, so that a device too can hold a value, controls and
        ' graphics; its Relationship says whether it is a device. GetDeviceByRef and GetFeatureByRef
        ' hand out copies, as HomeSeer does: a change to them is kept only through an Update call.

        Private Function Item(devOrFeatRef As Integer) As HsFeature
            Dim oItem As HsFeature = Nothing
            dItems.TryGetValue(devOrFeatRef, oItem)
            Return oItem
        End Function

        Private Function IsDevice(oItem As AbstractHsDevice) As Boolean
            Return oItem.Relationship = ERelationship.Device
        End Function

        ''' <summary>A shallow copy of any object (its fields as they are).</summary>
        Private Shared Function ShallowCopy(Of T)(o As T) As T
            If o Is Nothing Then Return Nothing
            Return CType(GetType(Object).GetMethod("MemberwiseClone", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(o, Nothing), T)
        End Function

        Private Shared Function CopyGraphic(oGraphic As StatusGraphic) As StatusGraphic
            Dim oCopy As StatusGraphic = ShallowCopy(oGraphic)
            If oCopy IsNot Nothing Then oCopy.TargetRange = ShallowCopy(oGraphic.TargetRange)
            Return oCopy
        End Function

        Private Shared Function CopyControl(oControl As StatusControl) As StatusControl
            Dim oCopy As StatusControl = ShallowCopy(oControl)
            If oCopy IsNot Nothing Then oCopy.TargetRange = ShallowCopy(oControl.TargetRange)
            Return oCopy
        End Function

        ''' <summary>
        ''' A copy of a property value that shares nothing the holder could change later; values of
        ''' other types are returned as they are.
        ''' </summary>
        Private Shared Function CopyValue(o As Object) As Object
            If TypeOf o Is HashSet(Of Integer) Then Return New HashSet(Of Integer)(CType(o, HashSet(Of Integer)))
            If TypeOf o Is List(Of String) Then Return New List(Of String)(CType(o, List(Of String)))
            If TypeOf o Is List(Of StatusGraphic) Then
                Dim lCopy As New List(Of StatusGraphic)
                For Each oGraphic As StatusGraphic In CType(o, List(Of StatusGraphic))
                    lCopy.Add(CopyGraphic(oGraphic))
                Next
                Return lCopy
            End If
            If TypeOf o Is StatusControlCollection Then
                Dim oCopy As New StatusControlCollection
                For Each oControl As StatusControl In CType(o, StatusControlCollection).Values
                    oCopy.Add(CopyControl(oControl))
                Next
                Return oCopy
            End If
            If TypeOf o Is PlugExtraData Then
                Dim oFrom As PlugExtraData = CType(o, PlugExtraData)
                Dim oCopy As New PlugExtraData
                For Each sKey As String In oFrom.NamedKeys
                    oCopy.AddNamed(sKey, oFrom(sKey))
                Next
                Return oCopy
            End If
            If TypeOf o Is StatusGraphic Then Return CopyGraphic(CType(o, StatusGraphic))
            If TypeOf o Is StatusControl Then Return CopyControl(CType(o, StatusControl))
            If TypeOf o Is TypeInfo OrElse TypeOf o Is ValueRange Then Return ShallowCopy(o)
            Return o
        End Function

        ''' <summary>
        ''' Copies every settable property that both objects have (those of AbstractHsDevice, and
        ''' those of HsFeature when both are features).
        ''' </summary>
        Private Shared Sub CopyProperties(oFrom As AbstractHsDevice, oTo As AbstractHsDevice)
            For Each oProperty As Reflection.PropertyInfo In oTo.GetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If Not oProperty.CanWrite OrElse oProperty.GetIndexParameters.Length > 0 Then Continue For
                If Not oProperty.DeclaringType.IsAssignableFrom(oFrom.GetType) Then Continue For
                oProperty.SetValue(oTo, CopyValue(oProperty.GetValue(oFrom, Nothing)), Nothing)
            Next
        End Sub

        Private Shared Function AsDevice(oItem As HsFeature) As HsDevice
            Dim oDevice As New HsDevice
            CopyProperties(oItem, oDevice)
            Return oDevice
        End Function

        Private Shared Function AsFeature(oItem As HsFeature) As HsFeature
            Dim oFeature As New HsFeature
            CopyProperties(oItem, oFeature)
            Return oFeature
        End Function

        Private Function NewRef() As Integer
            iLastRef += 1
            Return iLastRef
        End Function

        Public Function CreateDevice(deviceData As NewDeviceData) As Integer Implements IHsController.CreateDevice
            Dim oItem As New HsFeature
            CopyProperties(deviceData.Device, oItem)
            SyncLock oLock
                oItem.Ref = NewRef()
                oItem.Relationship = ERelationship.Device
                oItem.LastChange = Now
                dItems.Add(oItem.Ref, oItem)
            End SyncLock
            Return oItem.Ref
        End Function

        ''' <summary>The feature joins its device: each lists the other in AssociatedDevices.</summary>
        Public Function CreateFeatureForDevice(featureData As NewFeatureData) As Integer Implements IHsController.CreateFeatureForDevice
            Dim oItem As HsFeature = AsFeature(featureData.Feature)
            SyncLock oLock
                Dim oDevice As HsFeature = Item(featureData.DeviceRef)
                If oDevice Is Nothing Then Throw New KeyNotFoundException("No device with ref " & featureData.DeviceRef.ToString)
                oItem.Ref = NewRef()
                oItem.Relationship = ERelationship.Feature
                oItem.AssociatedDevices = New HashSet(Of Integer) From {featureData.DeviceRef}
                oItem.LastChange = Now
                dItems.Add(oItem.Ref, oItem)
                oDevice.AssociatedDevices.Add(oItem.Ref)
            End SyncLock
            Return oItem.Ref
        End Function

        Public Function DoesRefExist(devOrFeatRef As Integer) As Boolean Implements IHsController.DoesRefExist
            SyncLock oLock
                Return dItems.ContainsKey(devOrFeatRef)
            End SyncLock
        End Function

        Public Function IsRefDevice(devOrFeatRef As Integer) As Boolean Implements IHsController.IsRefDevice
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                Return oItem IsNot Nothing AndAlso IsDevice(oItem)
            End SyncLock
        End Function

        ''' <summary>A copy of the ref as a device (a feature's ref gives its data in a device); Nothing for no such ref.</summary>
        Public Function GetDeviceByRef(devRef As Integer) As HsDevice Implements IHsController.GetDeviceByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devRef)
                If oItem Is Nothing Then Return Nothing
                Return AsDevice(oItem)
            End SyncLock
        End Function

        ''' <summary>A copy of the ref as a feature; Nothing for no such ref.</summary>
        Public Function GetFeatureByRef(featRef As Integer) As HsFeature Implements IHsController.GetFeatureByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(featRef)
                If oItem Is Nothing Then Return Nothing
                Return AsFeature(oItem)
            End SyncLock
        End Function

        ''' <summary>A copy of the lowest ref with the address; a feature with Ref -1 when none has it.</summary>
        Public Function GetFeatureByAddress(address As String) As HsFeature Implements IHsController.GetFeatureByAddress
            SyncLock oLock
                For Each iRef As Integer In SortedRefs()
                    If dItems(iRef).Address = address Then Return AsFeature(dItems(iRef))
                Next
            End SyncLock
            Return New HsFeature(-1)
        End Function

        Private Function SortedRefs() As List(Of Integer)
            Dim lRefs As New List(Of Integer)(dItems.Keys)
            lRefs.Sort()
            Return lRefs
        End Function

        Public Function GetAllRefs() As List(Of Integer) Implements IHsController.GetAllRefs
            SyncLock oLock
                Return SortedRefs()
            End SyncLock
        End Function

        Public Function GetAllDeviceRefs() As List(Of Integer) Implements IHsController.GetAllDeviceRefs
            SyncLock oLock
                Return SortedRefs.FindAll(Function(r) IsDevice(dItems(r)))
            End SyncLock
        End Function

        ''' <summary>Removes the ref and, for a device, its features; no other ref lists them afterwards.</summary>
        Public Function DeleteDevice(devRef As Integer) As Boolean Implements IHsController.DeleteDevice
            SyncLock oLock
                Dim oItem As HsFeature = Item(devRef)
                If oItem Is Nothing Then Return False
                If IsDevice(oItem) Then
                    For Each iFeature As Integer In New List(Of Integer)(oItem.AssociatedDevices)
                        Dim oFeature As HsFeature = Item(iFeature)
                        If oFeature IsNot Nothing AndAlso Not IsDevice(oFeature) AndAlso oFeature.AssociatedDevices.Contains(devRef) Then RemoveRef(iFeature)
                    Next
                End If
                RemoveRef(devRef)
            End SyncLock
            Return True
        End Function

        Public Function DeleteFeature(featRef As Integer) As Boolean Implements IHsController.DeleteFeature
            SyncLock oLock
                If Not dItems.ContainsKey(featRef) Then Return False
                RemoveRef(featRef)
            End SyncLock
            Return True
        End Function

        Private Sub RemoveRef(iRef As Integer)
            dItems.Remove(iRef)
            For Each oOther As HsFeature In dItems.Values
                oOther.AssociatedDevices.Remove(iRef)
            Next
        End Sub

        ''' <summary>
        ''' The property of an EProperty name other than its own: several names read the same thing.
        ''' </summary>
        Private Shared Function PropertyName([property] As EProperty) As String
            Select Case [property]
                Case EProperty.AssociatedDevRefs : Return "AssociatedDevices"
                Case EProperty.DeviceType : Return "TypeInfo"
                Case EProperty.MiscFlags : Return "Misc"
                Case EProperty.DisplayType : Return "FeatureDisplayType"
                Case EProperty.Status, EProperty.Label, EProperty.InterfaceLabel : Return "DisplayedStatus"
                Case Else : Return [property].ToString
            End Select
        End Function

        ''' <summary>A copy of the property's value; Nothing for no such ref or a property a feature does not have.</summary>
        Public Function GetPropertyByRef(devOrFeatRef As Integer, [property] As EProperty) As Object Implements IHsController.GetPropertyByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return Nothing
                Dim oProperty As Reflection.PropertyInfo = GetType(HsFeature).GetProperty(PropertyName([property]), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If oProperty Is Nothing OrElse oProperty.GetIndexParameters.Length > 0 Then Return Nothing
                Return CopyValue(oProperty.GetValue(oItem, Nothing))
            End SyncLock
        End Function

        ''' <summary>
        ''' Sets the property to a copy of the value, converted to the property's type. Value and
        ''' StatusString go the way of UpdateFeatureValueByRef and UpdateFeatureValueStringByRef.
        ''' False for no such ref, a property that can't be set, or a value that does not convert.
        ''' </summary>
        Public Function UpdatePropertyByRef(devOrFeatRef As Integer, [property] As EProperty, value As Object) As Boolean Implements IHsController.UpdatePropertyByRef
            If [property] = EProperty.Value Then
                Try
                    Return UpdateFeatureValueByRef(devOrFeatRef, CDbl(value))
                Catch ex As InvalidCastException
                    Return False
                End Try
            End If
            If [property] = EProperty.StatusString Then Return UpdateFeatureValueStringByRef(devOrFeatRef, If(value Is Nothing, "", value.ToString))
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing OrElse [property] = EProperty.Ref Then Return False
                Dim oProperty As Reflection.PropertyInfo = GetType(HsFeature).GetProperty(PropertyName([property]), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If oProperty Is Nothing OrElse Not oProperty.CanWrite OrElse oProperty.GetIndexParameters.Length > 0 Then Return False
                Dim oValue As Object = value
                Try
                    If oValue IsNot Nothing AndAlso Not oProperty.PropertyType.IsInstanceOfType(oValue) Then
                        If oProperty.PropertyType Is GetType(HashSet(Of Integer)) AndAlso TypeOf oValue Is IEnumerable(Of Integer) Then
                            oValue = New HashSet(Of Integer)(CType(oValue, IEnumerable(Of Integer)))
                        ElseIf oProperty.PropertyType Is GetType(StatusControlCollection) AndAlso TypeOf oValue Is IEnumerable(Of StatusControl) Then
                            oValue = New StatusControlCollection(CType(oValue, IEnumerable(Of StatusControl)))
                        ElseIf oProperty.PropertyType.IsEnum Then
                            oValue = [Enum].ToObject(oProperty.PropertyType, CTypeDynamic(oValue, [Enum].GetUnderlyingType(oProperty.PropertyType)))
                        Else
                            oValue = CTypeDynamic(oValue, oProperty.PropertyType)
                        End If
                    End If
                Catch ex As Exception
                    Return False
                End Try
                oProperty.SetValue(oItem, CopyValue(oValue), Nothing)
            End SyncLock
            Return True
        End Function

#End Region

#Region "Values and strings"

        ''' <summary>
        ''' Sets the value. VALUE_SET follows every call and VALUE_CHANGE a new value; LastChange moves
        ''' with a new value, and with a set unless the feature has SetDoesNotChangeLastChange.
        ''' </summary>
        Public Function UpdateFeatureValueByRef(featRef As Integer, value As Double) As Boolean Implements IHsController.UpdateFeatureValueByRef
            Dim sAddress As String
            Dim dOld As Double
            SyncLock oLock
                Dim oItem As HsFeature = Item(featRef)
                If oItem Is Nothing Then Return False
                sAddress = oItem.Address
                dOld = oItem.Value
                oItem.Value = value
                If dOld <> value OrElse Not oItem.ContainsMiscFlag(EMiscFlag.SetDoesNotChangeLastChange) Then oItem.LastChange = Now
            End SyncLock
            RaiseHsEvent(Constants.HSEvent.VALUE_SET, {Constants.HSEvent.VALUE_SET, sAddress, value, dOld, featRef})
            If dOld <> value Then RaiseHsEvent(Constants.HSEvent.VALUE_CHANGE, {Constants.HSEvent.VALUE_CHANGE, sAddress, value, dOld, featRef})
            Return True
        End Function

        ''' <summary>Sets the status text; STRING_CHANGE follows a new text.</summary>
        Public Function UpdateFeatureValueStringByRef(featRef As Integer, value As String) As Boolean Implements IHsController.UpdateFeatureValueStringByRef
            Dim sAddress As String
            Dim bChanged As Boolean
            If value Is Nothing Then value = ""
            SyncLock oLock
                Dim oItem As HsFeature = Item(featRef)
                If oItem Is Nothing Then Return False
                sAddress = oItem.Address
                bChanged = oItem.StatusString <> value
                oItem.StatusString = value
                If bChanged Then oItem.LastChange = Now
            End SyncLock
            If bChanged Then RaiseHsEvent(Constants.HSEvent.STRING_CHANGE, {Constants.HSEvent.STRING_CHANGE, sAddress, value, featRef})
            Return True
        End Function

        ''' <summary>
        ''' A control from HomeSeer: logged under "Device Control" as "Device: Location2 Location Name
        ''' Set to 'label'", then handed to ControlCallback when the feature belongs to a plugin and
        ''' the host set one, else the value is set.
        ''' </summary>
        Public Function SendControlForFeatureByValue(devOrFeatRef As Integer, value As Double) As Boolean Implements IHsController.SendControlForFeatureByValue
            Dim sText As String
            Dim sInterface As String
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return False
                Dim oControl As StatusControl = oItem.StatusControls.GetControlForValue(value)
                Dim sLabel As String = value.ToString(Globalization.CultureInfo.InvariantCulture)
                If oControl IsNot Nothing AndAlso Not oControl.IsRange AndAlso oControl.Label <> "" Then sLabel = oControl.Label
                sText = "Device: " & oItem.Location2 & " " & oItem.Location & " " & oItem.Name & " Set to '" & sLabel & "'"
                sInterface = oItem.Interface
            End SyncLock
            AddLog(ELogType.Info.ToString, "Device Control", sText, "")
            Dim oControlCallback As Action(Of Integer, Double) = ControlCallback
            If oControlCallback IsNot Nothing AndAlso sInterface <> "" Then
                oControlCallback(devOrFeatRef, value)
                Return True
            End If
            Return UpdateFeatureValueByRef(devOrFeatRef, value)
        End Function

#End Region

#Region "Status controls and graphics"

        Public Function AddStatusControlToFeature(featRef As Integer, statusControl As StatusControl) As Boolean Implements IHsController.AddStatusControlToFeature
            If statusControl Is Nothing Then Return False
            SyncLock oLock
                Dim oItem As HsFeature = Item(featRef)
                If oItem Is Nothing Then Return False
                oItem.StatusControls.Add(CopyControl(statusControl))
            End SyncLock
            Return True
        End Function

        Public Sub ClearStatusControlsByRef(devOrFeatRef As Integer) Implements IHsController.ClearStatusControlsByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem IsNot Nothing Then oItem.StatusControls = New StatusControlCollection
            End SyncLock
        End Sub

        ''' <summary>Removes the controls for exactly that value (range controls stay).</summary>
        Public Function DeleteStatusControlByValue(devOrFeatRef As Integer, value As Double) As Boolean Implements IHsController.DeleteStatusControlByValue
            Dim bRemoved As Boolean = False
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return False
                For Each oControl As StatusControl In oItem.StatusControls.Values
                    If Not oControl.IsRange AndAlso oControl.TargetValue = value Then bRemoved = oItem.StatusControls.Remove(oControl) OrElse bRemoved
                Next
            End SyncLock
            Return bRemoved
        End Function

        ''' <summary>A copy of the controls; an empty collection for no such ref.</summary>
        Public Function GetStatusControlCollectionByRef(devOrFeatRef As Integer) As StatusControlCollection Implements IHsController.GetStatusControlCollectionByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return New StatusControlCollection
                Return CType(CopyValue(oItem.StatusControls), StatusControlCollection)
            End SyncLock
        End Function

        Public Function GetStatusControlsByRef(devOrFeatRef As Integer) As List(Of StatusControl) Implements IHsController.GetStatusControlsByRef
            Return GetStatusControlCollectionByRef(devOrFeatRef).Values
        End Function

        ''' <summary>A copy of the first control for the value, or Nothing.</summary>
        Public Function GetStatusControlForValue(devOrFeatRef As Integer, value As Double) As StatusControl Implements IHsController.GetStatusControlForValue
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return Nothing
                Return CopyControl(oItem.StatusControls.GetControlForValue(value))
            End SyncLock
        End Function

        Public Function AddStatusGraphicToFeature(featRef As Integer, statusGraphic As StatusGraphic) As Boolean Implements IHsController.AddStatusGraphicToFeature
            If statusGraphic Is Nothing Then Return False
            SyncLock oLock
                Dim oItem As HsFeature = Item(featRef)
                If oItem Is Nothing Then Return False
                oItem.StatusGraphics.Add(CopyGraphic(statusGraphic))
            End SyncLock
            Return True
        End Function

        Public Sub ClearStatusGraphicsByRef(devOrFeatRef As Integer) Implements IHsController.ClearStatusGraphicsByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem IsNot Nothing Then oItem.StatusGraphics = New List(Of StatusGraphic)
            End SyncLock
        End Sub

        ''' <summary>A copy of the graphics; an empty list for no such ref.</summary>
        Public Function GetStatusGraphicsByRef(devOrFeatRef As Integer) As List(Of StatusGraphic) Implements IHsController.GetStatusGraphicsByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return New List(Of StatusGraphic)
                Return CType(CopyValue(oItem.StatusGraphics), List(Of StatusGraphic))
            End SyncLock
        End Function

        Public Function GetStatusGraphicCountByRef(devOrFeatRef As Integer) As Integer Implements IHsController.GetStatusGraphicCountByRef
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return 0
                Return oItem.StatusGraphics.Count
            End SyncLock
        End Function

        ''' <summary>A copy of the first graphic for the value, or Nothing.</summary>
        Public Function GetStatusGraphicForValue(devOrFeatRef As Integer, value As Double) As StatusGraphic Implements IHsController.GetStatusGraphicForValue
            SyncLock oLock
                Dim oItem As HsFeature = Item(devOrFeatRef)
                If oItem Is Nothing Then Return Nothing
                Return CopyGraphic(oItem.GetStatusGraphicForValue(value))
            End SyncLock
        End Function

#End Region

#Region "Triggers and energy"

        Public Function GetTriggersByType(pluginId As String, triggerNumber As Integer) As TrigActInfo() Implements IHsController.GetTriggersByType
            Dim lResult As New List(Of TrigActInfo)
            SyncLock oLock
                For Each oTrigger As PluginTrigger In lTriggers
                    If SameName(oTrigger.PluginId, pluginId) AndAlso oTrigger.TriggerNumber = triggerNumber Then lResult.Add(oTrigger.Trigger)
                Next
            End SyncLock
            Return lResult.ToArray
        End Function

        Public Sub TriggerFire(pluginId As String, trigInfo As TrigActInfo) Implements IHsController.TriggerFire
            SyncLock oLock
                Dim iNumber As Integer = 0
                For Each oTrigger As PluginTrigger In lTriggers
                    If oTrigger.Trigger Is trigInfo Then iNumber = oTrigger.TriggerNumber
                Next
                lFired.Add(New PluginTrigger With {.PluginId = pluginId, .TriggerNumber = iNumber, .Trigger = trigInfo, .Time = Now})
            End SyncLock
        End Sub

        Public Function Energy_SetEnergyDevice(devRef As Integer, deviceType As Constants.enumEnergyDevice) As Boolean Implements IHsController.Energy_SetEnergyDevice
            SyncLock oLock
                dEnergyDevices(devRef) = deviceType
            End SyncLock
            Return True
        End Function

        Public Function Energy_AddData(devRef As Integer, data As EnergyData) As Boolean Implements IHsController.Energy_AddData
            If data Is Nothing Then Return False
            SyncLock oLock
                lEnergyData.Add(data)
            End SyncLock
            Return True
        End Function

#End Region

#Region "INI files"

        ' A plain [section] key=value file. Sections and keys match without regard to case; a value is
        ' everything after the first "=", kept as written. Each call reads the file again, so changes
        ' the plugin makes to the file itself are seen.

        Private Function IniPath(fileName As String) As String
            Return Path.Combine(ConfigPath, fileName)
        End Function

        Private Shared Function ReadIniLines(sPath As String) As List(Of String)
            If Not File.Exists(sPath) Then Return New List(Of String)
            Return New List(Of String)(File.ReadAllLines(sPath))
        End Function

        Private Shared Function IniSectionOf(sLine As String) As String
            Dim s As String = sLine.Trim
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then Return s.Substring(1, s.Length - 2).Trim
            Return Nothing
        End Function

        ''' <summary>The key of a key=value line, or Nothing for a comment, blank or section line.</summary>
        Private Shared Function KeyName(sLine As String) As String
            Dim s As String = sLine.TrimStart
            If s = "" OrElse s.StartsWith(";") OrElse s.StartsWith("[") Then Return Nothing
            Dim i As Integer = sLine.IndexOf("="c)
            If i < 0 Then Return Nothing
            Return sLine.Substring(0, i).Trim
        End Function

        Private Shared Function ValueOf(sLine As String) As String
            Return sLine.Substring(sLine.IndexOf("="c) + 1)
        End Function

        Private Shared Function SameName(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function GetINISetting(sectionName As String, key As String, defaultVal As String, fileName As String) As String Implements IHsController.GetINISetting
            SyncLock oIniLock
                Dim bIn As Boolean = False
                For Each sLine As String In ReadIniLines(IniPath(fileName))
                    Dim sSection As String = IniSectionOf(sLine)
                    If sSection IsNot Nothing Then
                        bIn = SameName(sSection, sectionName)
                    ElseIf bIn AndAlso SameName(KeyName(sLine), key) Then
                        Return ValueOf(sLine)
                    End If
                Next
            End SyncLock
            Return defaultVal
        End Function

        Public Sub SaveINISetting(sectionName As String, key As String, value As String, fileName As String) Implements IHsController.SaveINISetting
            SyncLock oIniLock
                Dim sPath As String = IniPath(fileName)
                Dim lLines As List(Of String) = ReadIniLines(sPath)
                Dim sNew As String = key & "=" & If(value, "")
                Dim bIn As Boolean = False
                Dim iLastInSection As Integer = -1
                For i As Integer = 0 To lLines.Count - 1
                    Dim sSection As String = IniSectionOf(lLines(i))
                    If sSection IsNot Nothing Then
                        bIn = SameName(sSection, sectionName)
                        If bIn Then iLastInSection = i
                    ElseIf bIn Then
                        If SameName(KeyName(lLines(i)), key) Then
                            lLines(i) = sNew
                            WriteIniLines(sPath, lLines)
                            Exit Sub
                        End If
                        If lLines(i).Trim <> "" Then iLastInSection = i
                    End If
                Next
                If iLastInSection >= 0 Then
                    lLines.Insert(iLastInSection + 1, sNew)
                Else
                    If lLines.Count > 0 AndAlso lLines(lLines.Count - 1).Trim <> "" Then lLines.Add("")
                    lLines.Add("[" & sectionName & "]")
                    lLines.Add(sNew)
                End If
                WriteIniLines(sPath, lLines)
            End SyncLock
        End Sub

        Private Shared Sub WriteIniLines(sPath As String, lLines As List(Of String))
            Directory.CreateDirectory(Path.GetDirectoryName(sPath))
            File.WriteAllLines(sPath, lLines, New UTF8Encoding(False))
        End Sub

        ''' <summary>The keys and values of a section, in file order; empty when there is no such section.</summary>
        Public Function GetIniSection(section As String, fileName As String) As Dictionary(Of String, String) Implements IHsController.GetIniSection
            Dim dResult As New Dictionary(Of String, String)
            SyncLock oIniLock
                Dim bIn As Boolean = False
                For Each sLine As String In ReadIniLines(IniPath(fileName))
                    Dim sSection As String = IniSectionOf(sLine)
                    If sSection IsNot Nothing Then
                        bIn = SameName(sSection, section)
                    ElseIf bIn Then
                        Dim sKey As String = KeyName(sLine)
                        If sKey IsNot Nothing AndAlso Not dResult.ContainsKey(sKey) Then dResult.Add(sKey, ValueOf(sLine))
                    End If
                Next
            End SyncLock
            Return dResult
        End Function

        ''' <summary>Removes the section, its header and all its keys.</summary>
        Public Sub ClearIniSection(sectionName As String, fileName As String) Implements IHsController.ClearIniSection
            SyncLock oIniLock
                Dim sPath As String = IniPath(fileName)
                If Not File.Exists(sPath) Then Exit Sub
                Dim lLines As New List(Of String)
                Dim bIn As Boolean = False
                For Each sLine As String In ReadIniLines(sPath)
                    Dim sSection As String = IniSectionOf(sLine)
                    If sSection IsNot Nothing Then bIn = SameName(sSection, sectionName)
                    If Not bIn Then lLines.Add(sLine)
                Next
                WriteIniLines(sPath, lLines)
            End SyncLock
        End Sub

#End Region

    End Class

End Namespace
