' Holds one JSON object describing a panel or gateway, with its hardware versions, status flags,
' setup progress and dealer details, for Newtonsoft.Json to fill or write out. Each JsonProperty
' attribute ties a snake_case JSON key to a property, so the serializer needs no naming strategy
' and renaming a property leaves the wire format unchanged.
Imports Newtonsoft.Json


''' <summary>
''' Every property is a String, so Newtonsoft turns JSON numbers and booleans into their text form.
''' Callers must parse flags and numbers themselves, and any key missing from the payload leaves its
''' property as Nothing.
''' </summary>
Class AbodeLoginPanel
    ''' <summary>
    ''' The attribute, not the lowercase property name, sets the key, so serialization writes
    ''' "Is_real". Deserialization also accepts "is_real" because Newtonsoft falls back to
    ''' case-insensitive matching.
    ''' </summary>
    <JsonProperty("Is_real")>
    Public Property is_real As String
    <JsonProperty("site_id")>
    Public Property Site_id As String
    <JsonProperty("is_demo")>
    Public Property Is_demo As String
    <JsonProperty("rf51_version")>
    Public Property Rf51_version As String
    <JsonProperty("model")>
    Public Property Model As String
    <JsonProperty("mac")>
    Public Property Mac As String
    <JsonProperty("xml_version")>
    Public Property Xml_version As String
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
    ''' <summary>
    ''' Status values such as ac_fail, battery, jam and rssi stay raw text, so comparisons must use
    ''' the exact strings the service sends.
    ''' </summary>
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
    <JsonProperty("setup_gateway")>
    Public Property Setup_gateway As String
    ''' <summary>
    ''' Matching goes by key, so declaring zones 5 to 10 after the contacts, billing and users keys
    ''' has no effect on mapping.
    ''' </summary>
    <JsonProperty("setup_zone_1")>
    Public Property Setup_zone_1 As String
    <JsonProperty("setup_zone_2")>
    Public Property Setup_zone_2 As String
    <JsonProperty("setup_zone_3")>
    Public Property Setup_zone_3 As String
    <JsonProperty("setup_zone_4")>
    Public Property Setup_zone_4 As String
    <JsonProperty("setup_contacts")>
    Public Property Setup_contacts As String
    <JsonProperty("setup_billing")>
    Public Property Setup_billing As String
    <JsonProperty("setup_users")>
    Public Property Setup_users As String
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
    <JsonProperty("dealer_id")>
    Public Property Dealer_id As String
    <JsonProperty("plan_set_id")>
    Public Property Plan_set_id As String
    <JsonProperty("dealer_name")>
    Public Property Dealer_name As String
    ''' <summary>
    ''' Maps the JSON "id" key as text, so numeric and string identifiers both deserialize without
    ''' error.
    ''' </summary>
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("dealer_address")>
    Public Property Dealer_address As String
    <JsonProperty("dealer_domain")>
    Public Property Dealer_domain As String
    <JsonProperty("domain_alias")>
    Public Property Domain_alias As String
    <JsonProperty("dealer_support_url")>
    Public Property Dealer_support_url As String
    <JsonProperty("app_launch_url")>
    Public Property App_launch_url As String
    <JsonProperty("gateway_model")>
    Public Property Gateway_model As String
    <JsonProperty("has_wifi")>
    Public Property Has_wifi As String
End Class
