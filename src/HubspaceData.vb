' Maps the JSON from Hubspace device services onto typed objects through Newtonsoft.Json. It has
' two independent roots: HubspaceData, the device state payload, and HubspaceMeta, the device
' metadata payload. Under HubspaceMeta, each entry leads through Description to Functions, then
' Values, then DeviceValues and Range. No conversion logic lives here. Each JsonProperty name
' fixes the key written on serialization, and on reading, Newtonsoft also accepts keys that differ
' only in letter case.
Imports Newtonsoft.Json

''' <summary>
''' The root of the state payload. Devices stays Nothing when the "devices" key is absent, so
''' callers must check it before looping.
''' </summary>
Class HubspaceData
<JsonProperty("devices")>
Public Property Devices As HubspaceAttributes()
End Class

''' <summary>
''' One device's reported state, with the device identifier beside its flat list of attributes.
''' </summary>
Class HubspaceAttributes
<JsonProperty("deviceID")>
Public Property DeviceID As String

<JsonProperty("attributes")>
Public Property Attributes As HubspaceAttribute()
End Class

''' <summary>
''' Data and Value are both kept as raw strings, so any numeric or boolean reading must be parsed by
''' the caller.
''' </summary>
Class HubspaceAttribute
<JsonProperty("id")>
Public Property Id As Integer

<JsonProperty("data")>
Public Property Data As String

<JsonProperty("value")>
Public Property Value As String

''' <summary>
''' A Long cannot hold null, so a JSON null here makes deserialization throw. A missing key leaves
''' the value at 0.
''' </summary>
<JsonProperty("updatedTimestamp")>
Public Property UpdatedTimestamp As Long
End Class

Class HubspaceMeta
<JsonProperty("meta")>
Public Property Meta As HubspaceMetaData()
End Class

''' <summary>
''' One metadata record. Description carries the device facts and the function list; Id and TypeId
''' are separate strings.
''' </summary>
Class HubspaceMetaData
<JsonProperty("id")>
Public Property Id As String

<JsonProperty("createdTimestampMs")>
Public Property createdTimestampMs As Long

<JsonProperty("updatedTimestampMs")>
Public Property UpdatedTimestampMs As Long

<JsonProperty("version")>
Public Property Version As Integer

<JsonProperty("typeId")>
Public Property TypeId As String

<JsonProperty("friendlyName")>
Public Property FriendlyName As String

<JsonProperty("friendlyDescription")>
Public Property FriendlyDescription As String

<JsonProperty("locale")>
Public Property Locale As String

<JsonProperty("image")>
Public Property Image As String

<JsonProperty("tag")>
Public Property Tag As String

<JsonProperty("description")>
Public Property Description As HubspaceMetaDescription

''' <summary>
''' Matching ignores case on reading, so JSON "deviceId" still binds here, but serialization writes
''' "DeviceId".
''' </summary>
<JsonProperty("DeviceId")>
Public Property deviceId As String

''' <summary>
''' Because the element type is Object, Newtonsoft fills this array with JToken values rather than
''' typed records.
''' </summary>
<JsonProperty("children")>
Public Property children As Object()
End Class

Class HubspaceMetaDescription
<JsonProperty("id")>
Public Property Id As String

<JsonProperty("createdTimestampMs")>
Public Property CreatedTimestampMs As Long

<JsonProperty("updatedTimestampMs")>
Public Property UpdatedTimestampMs As Long

<JsonProperty("version")>
Public Property Version As Integer

<JsonProperty("device")>
Public Property Device As HubspaceMetaDevice

<JsonProperty("defaultImage")>
Public Property DefaultImage As String

''' <summary>
''' Hints and Descriptions are untyped in the same way, so their elements arrive as JToken values.
''' </summary>
<JsonProperty("hints")>
Public Property Hints As Object()

<JsonProperty("functions")>
Public Property Functions As HubspaceMetaFunction()

<JsonProperty("descriptions")>
Public Property Descriptions As Object()
End Class

Class HubspaceMetaFunction
<JsonProperty("id")>
Public Property Id As String

<JsonProperty("createdTimestampMs")>
Public Property CreatedTimestampMs As Long

<JsonProperty("updatedTimestampMs")>
Public Property UpdatedTimestampMs As Long

<JsonProperty("functionClass")>
Public Property FunctionClass As String

<JsonProperty("functionInstance")>
Public Property FunctionInstance As String

''' <summary>
''' The brackets let the keyword Type be used as a property name.
''' </summary>
<JsonProperty("type")>
Public Property [Type] As String

<JsonProperty("schedulable")>
Public Property Schedulable As Boolean

<JsonProperty("values")>
Public Property Values As HubspaceMetaValue()
End Class

Class HubspaceMetaValue
''' <summary>
''' The attribute spells "Id" while the property is id. Reading still binds JSON "id" because
''' matching ignores case.
''' </summary>
<JsonProperty("Id")>
Public Property id As String

<JsonProperty("CreatedTimestampMs")>
Public Property CreatedTimestampMs As Long

<JsonProperty("updatedTimestampMs")>
Public Property UpdatedTimestampMs As Long

<JsonProperty("name")>
Public Property Name As String

<JsonProperty("deviceValues")>
Public Property DeviceValues As HubspaceMetaDeviceValues()

<JsonProperty("range")>
Public Property Range As HubspaceMetaRange
End Class

Class HubspaceMetaDeviceValues
<JsonProperty("Id")>
Public Property Id As String

<JsonProperty("CreatedTimestampMs")>
Public Property CreatedTimestampMs As Long

<JsonProperty("updatedTimestampMs")>
Public Property UpdatedTimestampMs As Long

<JsonProperty("type")>
Public Property [Type] As String

<JsonProperty("key")>
Public Property Key As String

<JsonProperty("value")>
Public Property Value As String
End Class

''' <summary>
''' Min, Max and Step are Integers. If the "range" key is absent, Range itself is Nothing rather
''' than an all-zero object.
''' </summary>
Class HubspaceMetaRange
<JsonProperty("min")>
Public Property Min As Integer

<JsonProperty("max")>
Public Property Max As Integer

<JsonProperty("step")>
Public Property [Step] As Integer
End Class

Class HubspaceMetaDevice
<JsonProperty("defaultName")>
Public Property DefaultName As String

<JsonProperty("manufacturerName")>
Public Property ManufacturerName As String

<JsonProperty("model")>
Public Property Model As String

<JsonProperty("type")>
Public Property [Type] As String

<JsonProperty("deviceClass")>
Public Property DeviceClass As String

<JsonProperty("profileId")>
Public Property ProfileId As String
End Class
