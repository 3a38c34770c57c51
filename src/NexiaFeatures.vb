''' <summary>
''' One zone from the service's JSON. Keys are bound through JsonProperty, so renaming a property
''' keeps the wire name, but changing the attribute text breaks binding silently: an unmatched key
''' is skipped and the property keeps its default.
''' </summary>
Class NexiaZones
    ''' <summary>
    ''' The wire key is "type" even though the property is TypeX; only the attribute text decides
    ''' which JSON key fills it.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("type")>
    Public Property TypeX As String
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property Id As String
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    <Newtonsoft.Json.JsonProperty("current_zone_mode")>
    Public Property Current_zone_mode As String
    <Newtonsoft.Json.JsonProperty("temperature")>
    Public Property Temperature As Double
    <Newtonsoft.Json.JsonProperty("setpoints")>
    Public Property Setpoints As Object
    <Newtonsoft.Json.JsonProperty("operating_state")>
    Public Property Operating_state As String
    <Newtonsoft.Json.JsonProperty("heating_setpoint")>
    Public Property Heating_setpoint As Object
    <Newtonsoft.Json.JsonProperty("cooling_setpoint")>
    Public Property Cooling_setpoint As Object
    <Newtonsoft.Json.JsonProperty("zone_status")>
    Public Property Zone_status As String
    <Newtonsoft.Json.JsonProperty("settings")>
    Public Property Settings As NexiaSetting()
    <Newtonsoft.Json.JsonProperty("icon")>
    Public Property Icon As Object
    <Newtonsoft.Json.JsonProperty("jcon")>
    Public Property Jcon As String
    <Newtonsoft.Json.JsonProperty("features")>
    Public Property Features As NexiaFeature()
    <Newtonsoft.Json.JsonProperty("_links")>
    Public Property Links As Object
End Class
''' <summary>
''' One feature of a zone. Its Members holds zones again, so zones and features can nest.
''' </summary>
Class NexiaFeature
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    ''' <summary>
    ''' Integer here but Double on NexiaZones, so the same reading can have different types
    ''' depending on whether it came from a zone or a feature.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("temperature")>
    Public Property Temperature As Integer
    <Newtonsoft.Json.JsonProperty("status")>
    Public Property Status As String
    <Newtonsoft.Json.JsonProperty("status_icon")>
    Public Property Status_icon As Object
    <Newtonsoft.Json.JsonProperty("actions")>
    Public Property Actions As Object
    <Newtonsoft.Json.JsonProperty("setpoint_delta")>
    Public Property Setpoint_delta As Integer
    <Newtonsoft.Json.JsonProperty("scale")>
    Public Property Scale As String
    ''' <summary>
    ''' Double, unlike the Integer Setpoint_delta above, so increments below one degree can bind.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("setpoint_increment")>
    Public Property Setpoint_increment As Double
    <Newtonsoft.Json.JsonProperty("setpoint_heat_min")>
    Public Property Setpoint_heat_min As Double
    <Newtonsoft.Json.JsonProperty("setpoint_heat_max")>
    Public Property Setpoint_heat_max As Double
    <Newtonsoft.Json.JsonProperty("setpoint_cool_min")>
    Public Property Setpoint_cool_min As Double
    <Newtonsoft.Json.JsonProperty("setpoint_cool_max")>
    Public Property Setpoint_cool_max As Double
    ''' <summary>
    ''' Declared String while the neighbouring setpoint limits are Double, so comparing it with them
    ''' needs a conversion first.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("setpoint_cool")>
    Public Property Setpoint_cool As String
    <Newtonsoft.Json.JsonProperty("system_status")>
    Public Property System_status As String
    <Newtonsoft.Json.JsonProperty("signal_strength")>
    Public Property Signal_strength As String
    <Newtonsoft.Json.JsonProperty("is_connected")>
    Public Property Is_connected As Boolean
    <Newtonsoft.Json.JsonProperty("has_dealer_identifier")>
    Public Property Has_dealer_identifier As Boolean
    <Newtonsoft.Json.JsonProperty("label")>
    Public Property Label As String
    <Newtonsoft.Json.JsonProperty("value")>
    Public Property Value As String
    <Newtonsoft.Json.JsonProperty("display_value")>
    Public Property Display_value As String
    <Newtonsoft.Json.JsonProperty("options")>
    Public Property Options As NexiaFeatureOption()
    <Newtonsoft.Json.JsonProperty("sensors")>
    Public Property Sensors As NexiaSensor()
    <Newtonsoft.Json.JsonProperty("should_show")>
    Public Property Should_show As Boolean
    ''' <summary>
    ''' Bound from "enabled"; the X suffix has no effect on the wire name.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("enabled")>
    Public Property EnabledX As Boolean
    <Newtonsoft.Json.JsonProperty("max_period_name_length")>
    Public Property Max_period_name_length As Integer
    <Newtonsoft.Json.JsonProperty("collection_url")>
    Public Property Collection_url As String
    <Newtonsoft.Json.JsonProperty("can_add_remove_periods")>
    Public Property Can_add_remove_periods As Boolean
    <Newtonsoft.Json.JsonProperty("max_periods_per_day")>
    Public Property Max_periods_per_day As Integer
    ''' <summary>
    ''' Left as Object because no typed shape is declared for these entries; readers receive the raw
    ''' JSON token.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("items")>
    Public Property Items As Object
    <Newtonsoft.Json.JsonProperty("device_identifier")>
    Public Property Device_identifier As String
    ''' <summary>
    ''' Nothing on a feature without "members", so a walk through nested zones must stop on Nothing,
    ''' not only on an empty array.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("members")>
    Public Property Members As NexiaZones()
End Class
''' <summary>
''' Array properties here are Nothing when the key is absent, not empty.
''' </summary>
Class NexiaSetting
    <Newtonsoft.Json.JsonProperty("type")>
    Public Property TypeX As String
    <Newtonsoft.Json.JsonProperty("title")>
    Public Property Title As String
    ''' <summary>
    ''' Object because a setting's current value may arrive as a string, number or other token;
    ''' compare it with care against option values of the same kind.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("current_value")>
    Public Property Current_value As Object
    <Newtonsoft.Json.JsonProperty("options")>
    Public Property Options As NexiaSettingOption()
    <Newtonsoft.Json.JsonProperty("labels")>
    Public Property Labels As String()
    ''' <summary>
    ''' Each element keeps its own JSON type, since the array is Object().
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("values")>
    Public Property Values As Object()
    <Newtonsoft.Json.JsonProperty("_links")>
    Public Property Links As Object
End Class
''' <summary>
''' One choice inside a setting's Options, pairing a raw Value with a display Label.
''' </summary>
Class NexiaSettingOption
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property Id As String
    <Newtonsoft.Json.JsonProperty("value")>
    Public Property Value As Object
    <Newtonsoft.Json.JsonProperty("label")>
    Public Property Label As String
    ''' <summary>
    ''' A missing key leaves Header False, the same as an explicit false.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("header")>
    Public Property Header As Boolean
End Class
''' <summary>
''' One choice inside a feature's Options; like NexiaSettingOption, but with no id or header.
''' </summary>
Class NexiaFeatureOption
    ''' <summary>
    ''' Object, so numeric and string values both bind without conversion and keep their JSON type.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("value")>
    Public Property Value As Object
    <Newtonsoft.Json.JsonProperty("label")>
    Public Property Label As String
End Class
