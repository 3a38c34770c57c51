''' <summary>
''' Newtonsoft.Json mappings for two response shapes: YoLinkSync wraps a "sync" envelope whose
''' data.list holds devices, while YoLinkDevicesList wraps a "devices" envelope whose data.devices
''' holds them. Both envelopes carry the same code, time, msgid, method and desc fields, and both
''' reach the one YoLinkDevices type.
''' </summary>
Class YoLinkSync
    <Newtonsoft.Json.JsonProperty("sync")>
    Public Property Sync As YoLinkSyncList

End Class
Class YoLinkSyncList
    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code As String

    ''' <summary>
    ''' Long rather than Integer, so numeric times beyond the 32-bit range still deserialize.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("time")>
    Public Property Time As Long

    <Newtonsoft.Json.JsonProperty("msgid")>
    Public Property Msgid As Long

    <Newtonsoft.Json.JsonProperty("method")>
    Public Property Method As String

    <Newtonsoft.Json.JsonProperty("desc")>
    Public Property Desc As String

    <Newtonsoft.Json.JsonProperty("data")>
    Public Property Data As YoLinkAccountList
End Class
Class YoLinkAccountList
    ''' <summary>
    ''' Each attribute name must match the JSON key exactly; here the array sits under "list",
    ''' whereas YoLinkData reads it from "devices".
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("list")>
    Public Property List() As YoLinkDevices()
End Class
''' <summary>
''' Command Class for getting devices
''' </summary>
Class YoLinkDevicesList
    <Newtonsoft.Json.JsonProperty("devices")>
    Public Property Devices As YoLinkDeviceList
End Class
''' <summary>
''' Command Class for getting devices
''' </summary>
Class YoLinkDeviceList
    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code As String

    <Newtonsoft.Json.JsonProperty("time")>
    Public Property Time As Long

    <Newtonsoft.Json.JsonProperty("msgid")>
    Public Property Msgid As Long

    <Newtonsoft.Json.JsonProperty("method")>
    Public Property Method As String

    <Newtonsoft.Json.JsonProperty("desc")>
    Public Property Desc As String

    <Newtonsoft.Json.JsonProperty("data")>
    Public Property Data As YoLinkData
End Class
''' <summary>
''' Command Class for getting data on the device
''' </summary>
Class YoLinkData
    <Newtonsoft.Json.JsonProperty("devices")>
    Public Property Devices() As YoLinkDevices()
End Class
Class YoLinkDevices
    <Newtonsoft.Json.JsonProperty("deviceId")>
    Public Property DeviceId As String

    <Newtonsoft.Json.JsonProperty("deviceUDID")>
    Public Property DeviceUDID As String

    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String

    <Newtonsoft.Json.JsonProperty("token")>
    Public Property Token As String

    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String

    ''' <summary>
    ''' Typed as Object, so whatever JSON value arrives is kept as Newtonsoft produces it rather
    ''' than being converted to a string.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("parentDeviceId")>
    Public Property ParentDeviceId As Object

    <Newtonsoft.Json.JsonProperty("modelName")>
    Public Property ModelName As String
End Class
