' These classes are plain shapes for Json.NET to fill from JSON text, and none of them holds
' logic. A NexiaHouse reply carries a success flag, an error string and a NexiaResult. Item data
' sits deeper, at Result.Links.Child(i).Data.Items(j). ThermostatSensor is not referenced by the
' other classes. Each JsonProperty string is the JSON key, so a property can be renamed without
' changing what is read. A key missing from the payload leaves its property at the type default.
Imports Newtonsoft.Json

''' <summary>
''' This class holds a sensor reading as numbers with separate validity flags. A missing key leaves
''' Temperature or Humidity at 0 and its flag False, so check the flag before trusting the value.
''' </summary>
Friend Class ThermostatSensor

    <JsonProperty("id")>
    Property Id As Integer

    <JsonProperty("name")>
    Property Name As String

    <JsonProperty("icon")>
    Property Icon As Object

    ''' <summary>
    ''' The property is named Xtype, but the JSON key stays "type", because the attribute, not the
    ''' name, decides the mapping.
    ''' </summary>
    <JsonProperty("type")>
    Property Xtype As String

    <JsonProperty("serial_number")>
    Property Serial_number As String

    <JsonProperty("temperature")>
    Property Temperature As Integer

    <JsonProperty("temperature_valid")>
    Property Temperature_valid As Boolean

    <JsonProperty("humidity")>
    Property Humidity As Integer

    <JsonProperty("humidity_valid")>
    Property Humidity_valid As Boolean

    <JsonProperty("has_online")>
    Property Has_online As Boolean

    <JsonProperty("has_battery")>
    Property Has_battery As Boolean

End Class

''' <summary>
''' This is the top-level reply. Read Success and ErrorX before Result, since Result is Nothing when
''' the JSON has no "result" key.
''' </summary>
Friend Class NexiaHouse

    <JsonProperty("success")>
    Property Success As Boolean

    <JsonProperty("error")>
    Property ErrorX As String

    <JsonProperty("result")>
    Property Result As NexiaResult

End Class

Friend Class NexiaResult

    <JsonProperty("id")>
    Property Id As Integer

    <JsonProperty("name")>
    Property Name As String

    ''' <summary>
    ''' Members typed Object receive whatever Json.NET builds for untyped values, normally JToken
    ''' instances, so callers must cast or query them.
    ''' </summary>
    <JsonProperty("third_party_integrations")>
    Property Tpi As Object()

    <JsonProperty("latitude")>
    Property Latitude As Double

    <JsonProperty("longitude")>
    Property Longitude As Double

    <JsonProperty("dealer_opt_in")>
    Property Dealer_opt_in As Boolean

    <JsonProperty("room_iq_enabled")>
    Property Room_iq_enabled As Boolean

    <JsonProperty("_links")>
    Property Links As NexiaLinks

End Class

Friend Class NexiaLinks

    <JsonProperty("self")>
    Property Self As NexiaHref

    <JsonProperty("edit")>
    Property Edit As NexiaHref()

    ''' <summary>
    ''' Child is an array that stays Nothing, not empty, when the key is absent or null, so guard
    ''' before indexing.
    ''' </summary>
    <JsonProperty("child")>
    Property Child As NexiaChild()

    <JsonProperty("feature_code_url")>
    Property Feature_code_url As NexiaHref()

    <JsonProperty("remove_zwave_device")>
    Property Remove_zwave_device As Object()

End Class

Friend Class NexiaHref

    <JsonProperty("href")>
    Property Href As String

    <JsonProperty("method")>
    Property Method As String

End Class

Friend Class NexiaChild

    <JsonProperty("href")>
    Property Href As String

    <JsonProperty("type")>
    Property TypeX As String

    <JsonProperty("data")>
    Property Data As NexiaData

End Class

Friend Class NexiaData

    <JsonProperty("items")>
    Property Items As NexiaItems()

    ''' <summary>
    ''' Unlike NexiaResult.Links, this Links is left untyped.
    ''' </summary>
    <JsonProperty("_links")>
    Property Links As Object

    <JsonProperty("item_type")>
    Property Item_type As String

End Class

Friend Class NexiaItems

    <JsonProperty("id")>
    Property Id As String

    <JsonProperty("name")>
    Property Name As String

    <JsonProperty("enabled")>
    Property EnabledX As Boolean

    <JsonProperty("settings")>
    Property Settings As NexiaSetting()

    <JsonProperty("triggers")>
    Property Triggers As Object()

    <JsonProperty("description")>
    Property Description As String

    <JsonProperty("icon")>
    Property Icon As Object()

    <JsonProperty("_links")>
    Property Links As Object

    <JsonProperty("current_mode")>
    Property Current_mode As String

    <JsonProperty("name_editable")>
    Property Name_editable As Boolean

    <JsonProperty("features")>
    Property Features As NexiaFeature()

    <JsonProperty("status_secondary")>
    Property Status_secondary As String

    <JsonProperty("last_updated_at")>
    Property Last_updated_at As String

    <JsonProperty("status_tertiary")>
    Property Status_tertiary As String

    <JsonProperty("type")>
    Property TypeX As String

    <JsonProperty("has_outdoor_temperature")>
    Property Has_outdoor_temperature As Boolean

    ''' <summary>
    ''' Outdoor_temperature and Indoor_humidity arrive as strings here, unlike the Integer fields on
    ''' ThermostatSensor, so numeric use needs parsing.
    ''' </summary>
    <JsonProperty("outdoor_temperature")>
    Property Outdoor_temperature As String

    <JsonProperty("has_indoor_humidity")>
    Property Has_indoor_humidity As Boolean

    <JsonProperty("connected")>
    Property Connected As Boolean

    <JsonProperty("indoor_humidity")>
    Property Indoor_humidity As String

    <JsonProperty("system_status")>
    Property System_status As String

    ''' <summary>
    ''' Delta is a Double and accepts any JSON number, fractional or whole.
    ''' </summary>
    <JsonProperty("delta")>
    Property Delta As Double

    <JsonProperty("manufacturer")>
    Property Manufacturer As String

    <JsonProperty("zones")>
    Property Zones As NexiaZones()

    <JsonProperty("generic_input_sensors")>
    Property Generic_input_sensors As Object()

End Class
