' Defines plain data classes that Newtonsoft.Json fills when a panel status object is
' deserialized, with each JsonProperty attribute binding a snake_case or numeric JSON key to a
' property. The tree runs from AbodePanel through Mode and Areas down to per-area mode tables.
' Nothing here reads or validates values, so any key absent from the JSON leaves its property as
' Nothing.
Imports Newtonsoft.Json

''' <summary>
''' Every scalar is typed String, so callers must parse flags and numbers such as online, battery or
''' rssi themselves. Json.NET turns primitive JSON tokens like booleans or numbers into their string
''' form when the target property is String.
''' </summary>
Class AbodePanel
    <JsonProperty("site_id")>
    Public Property Site_id As String

    <JsonProperty("version")>
    Public Property Version As String

    <JsonProperty("report_account")>
    Public Property Report_account As String

    <JsonProperty("online")>
    Public Property Online As String

    <JsonProperty("initialized")>
    Public Property Initialized As String

    <JsonProperty("net_version")>
    Public Property Net_version As String

    <JsonProperty("rf_version")>
    Public Property Rf_version As String

    <JsonProperty("zigbee_version")>
    Public Property Zigbee_version As String

    <JsonProperty("z_wave_version")>
    Public Property Z_wave_version As String

    <JsonProperty("timezone")>
    Public Property Timezone As String

    <JsonProperty("ac_fail")>
    Public Property Ac_fail As String

    <JsonProperty("battery")>
    Public Property Battery As String

    <JsonProperty("ip")>
    Public Property Ip As String

    <JsonProperty("jam")>
    Public Property Jam As String

    <JsonProperty("rssi")>
    Public Property Rssi As String

    <JsonProperty("is_real")>
    Public Property Is_real As String

    <JsonProperty("setup_zone_1")>
    Public Property Setup_zone_1 As String

    <JsonProperty("setup_zone_2")>
    Public Property Setup_zone_2 As String

    <JsonProperty("setup_zone_3")>
    Public Property Setup_zone_3 As String

    <JsonProperty("setup_zone_4")>
    Public Property Setup_zone_4 As String

    <JsonProperty("setup_zone_5")>
    Public Property Setup_zone_5 As String

    <JsonProperty("setup_zone_6")>
    Public Property Setup_zone_6 As String

    <JsonProperty("setup_zone_7")>
    Public Property Setup_zone_7 As String

    <JsonProperty("setup_zone_8")>
    Public Property Setup_zone_8 As String

    <JsonProperty("setup_zone_9")>
    Public Property Setup_zone_9 As String

    <JsonProperty("setup_zone_10")>
    Public Property Setup_zone_10 As String

    <JsonProperty("setup_gateway")>
    Public Property Setup_gateway As String

    <JsonProperty("setup_contacts")>
    Public Property Setup_contacts As String

    <JsonProperty("setup_billing")>
    Public Property Setup_billing As String

    <JsonProperty("setup_users")>
    Public Property Setup_users As String

    <JsonProperty("is_cellular")>
    Public Property Is_cellular As String

    <JsonProperty("plan_set_id")>
    Public Property Plan_set_id As String

    <JsonProperty("dealer_id")>
    Public Property Dealer_id As String

    ''' <summary>
    ''' VB is case-insensitive and the serialized name comes from the attribute, so the lowercase
    ''' spelling of tz_diff changes neither callers nor the JSON.
    ''' </summary>
    <JsonProperty("tz_diff")>
    Public Property tz_diff As String

    <JsonProperty("model")>
    Public Property Model As String

    <JsonProperty("gateway_model")>
    Public Property Gateway_model As String

    <JsonProperty("has_wifi")>
    Public Property Has_wifi As String

    <JsonProperty("has_s2_support")>
    Public Property Has_s2_support As String

    ''' <summary>
    ''' Mode and Areas are nested objects rather than strings. When their JSON value is null or
    ''' missing they stay Nothing, so check them before reading deeper members.
    ''' </summary>
    <JsonProperty("mode")>
    Public Property Mode As AbodePanelMode

    <JsonProperty("areas")>
    Public Property Areas As AbodePanelAreas


End Class

''' <summary>
''' Holds exactly two areas, each as a value and label pair. Keys for any further area have no
''' matching member, and Json.NET skips unmatched keys by default.
''' </summary>
Class AbodePanelMode
    <JsonProperty("area_1")>
    Public Property Area_1 As String

    <JsonProperty("area_1_label")>
    Public Property Area_1_label As String

    <JsonProperty("area_2")>
    Public Property Area_2 As String

    <JsonProperty("area_2_label")>
    Public Property Area_2_label As String
End Class

''' <summary>
''' The JSON keys "1" and "2" are not valid VB identifiers, so the attributes map them to Areas1 and
''' Areas2. Both use AbodeAreas1 because each area entry has the same shape.
''' </summary>
Class AbodePanelAreas
    <JsonProperty("1")>
    Public Property Areas1 As AbodeAreas1

    <JsonProperty("2")>
    Public Property Areas2 As AbodeAreas1
End Class

Class AbodeAreas1
    <JsonProperty("modes")>
    Public Property Modes As AbodeAreasModes
End Class

''' <summary>
''' Mode entries keyed "0" through "4" map to five properties of one shared type. A key outside that
''' range has no member and is dropped during deserialization.
''' </summary>
Class AbodeAreasModes
    <JsonProperty("0")>
    Public Property AreasModes0 As AbodeAreasModes0

    <JsonProperty("1")>
    Public Property AreasModes1 As AbodeAreasModes0

    <JsonProperty("2")>
    Public Property AreasModes2 As AbodeAreasModes0

    <JsonProperty("3")>
    Public Property AreasModes3 As AbodeAreasModes0

    <JsonProperty("4")>
    Public Property AreasModes4 As AbodeAreasModes0
End Class
