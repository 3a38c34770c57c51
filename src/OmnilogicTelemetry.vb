' Describes the shape of a JSON telemetry payload so Newtonsoft.Json can deserialize it into plain
' objects. OmnilogicTelemetryData is the root and holds a devices array. Each OmnilogicTelemetry
' carries system-wide fields plus arrays of OmnilogicBows, alarms and themes, and each
' OmnilogicBows nests a filter, heaters and equipment arrays. Every scalar is held as String, so
' callers convert numbers and flags themselves. The types hold no logic or shared state, and a key
' missing from the JSON leaves its property Nothing.
Imports Newtonsoft.Json

''' <summary>
''' Deserialize the whole payload into this type, then walk Devices; Devices stays Nothing when the
''' payload lacks a "devices" key.
''' </summary>
Class OmnilogicTelemetryData
    <JsonProperty("devices")> Public Property Devices As OmnilogicTelemetry()
End Class

Class OmnilogicTelemetry
    <JsonProperty("systemId")> Public Property SystemId As String
    <JsonProperty("statusVersion")> Public Property StatusVersion As String
    <JsonProperty("airTemp")> Public Property AirTemp As String
    <JsonProperty("status")> Public Property Status As String
    <JsonProperty("state")> Public Property State As String
    <JsonProperty("configUpdatedTime")> Public Property ConfigUpdatedTime As String
    <JsonProperty("datetime")> Public Property Datetime As String
    ''' <summary>
    ''' Typed as Object, so Newtonsoft.Json stores whatever JSON arrives here as a raw JToken.
    ''' Callers must inspect its shape, unlike the typed Relays array on OmnilogicBows.
    ''' </summary>
    <JsonProperty("Relays")> Public Property Relays As Object
    <JsonProperty("BOWS")> Public Property Bows As OmnilogicBows()
    <JsonProperty("BackyardName")> Public Property BackyardName As String
    ''' <summary>
    ''' The attribute is required because keys containing hyphens cannot be VB identifiers. Without
    ''' it, the serializer would look for "Msp_Vsp_Speed_Format" and leave this property Nothing.
    ''' </summary>
    <JsonProperty("Msp-Vsp-Speed-Format")> Public Property Msp_Vsp_Speed_Format As String
    <JsonProperty("Msp-Time-Format")> Public Property Msp_Time_Format As String
    <JsonProperty("Units")> Public Property Units As String
    <JsonProperty("Msp-Chlor-Display")> Public Property Msp_Chlor_Display As String
    <JsonProperty("Msp-Language")> Public Property Msp_Language As String
    <JsonProperty("Unit-of-Measurement")> Public Property Unit_of_Measurement As String
    ''' <summary>
    ''' This is the same alarm type that OmnilogicFilter uses, so one alarm handler can read both
    ''' levels.
    ''' </summary>
    <JsonProperty("Alarms")> Public Property Alarms As OmnilogicAlarms()
    <JsonProperty("Themes")> Public Property Themes As OmnilogicThemes()
    <JsonProperty("Unit-of-Temperature")> Public Property Unit_of_Temperature As String
End Class

Class OmnilogicThemes
    <JsonProperty("System-Id")> Public Property SystemId As String
    <JsonProperty("Name")> Public Property Name As String
End Class

Class OmnilogicAlarms
    <JsonProperty("BowID")> Public Property BowID As String
    <JsonProperty("EquipmentID")> Public Property EquipmentID As String
    <JsonProperty("Resource_Msg_Id")> Public Property Resource_Msg_Id As String
    <JsonProperty("Severity")> Public Property Severity As String
    <JsonProperty("Parameter1")> Public Property Parameter1 As String
    <JsonProperty("Parameter2")> Public Property Parameter2 As String
    ''' <summary>
    ''' Valid and Clearable arrive as text rather than Boolean, so compare them as strings.
    ''' </summary>
    <JsonProperty("Valid")> Public Property Valid As String
    <JsonProperty("Clearable")> Public Property Clearable As String
    <JsonProperty("Message")> Public Property Message As String
    <JsonProperty("Comment")> Public Property Comment As String
End Class

Class OmnilogicBows
    <JsonProperty("systemId")> Public Property SystemId As String
    <JsonProperty("flow")> Public Property Flow As String
    <JsonProperty("waterTemp")> Public Property WaterTemp As String
    <JsonProperty("Name")> Public Property Name As String
    <JsonProperty("Supports-Spillover")> Public Property Supports_Spillover As String
    <JsonProperty("Filter")> Public Property Filter As OmnilogicFilter
    <JsonProperty("VirtualHeater")> Public Property VirtualHeater As OmnilogicVirtualHeater
    ''' <summary>
    ''' Heater reads the single "Heater" object, while Heaters reads the separate "Heaters" array.
    ''' They share a type but are filled independently.
    ''' </summary>
    <JsonProperty("Heater")> Public Property Heater As OmnilogicHeater
    <JsonProperty("Chlorinator")> Public Property Chlorinator As OmnilogicChlorinator
    <JsonProperty("CSAD")> Public Property Csad As OmnilogicCSAD
    <JsonProperty("Groups")> Public Property Groups As OmnilogicGroups()
    <JsonProperty("Lights")> Public Property Lights As OmnilogicLights()
    <JsonProperty("Relays")> Public Property Relays As OmnilogicRelays()
    <JsonProperty("Pumps")> Public Property Pumps As OmnilogicPumps()
    <JsonProperty("Heaters")> Public Property Heaters As OmnilogicHeater()
End Class

Class OmnilogicFilter
    <JsonProperty("systemId")> Public Property SystemId As String
    <JsonProperty("valvePosition")> Public Property ValvePosition As String
    <JsonProperty("filterSpeed")> Public Property FilterSpeed As String
    <JsonProperty("filterState")> Public Property FilterState As String
    <JsonProperty("lastSpeed")> Public Property LastSpeed As String
    <JsonProperty("Name")> Public Property Name As String
    <JsonProperty("Shared-Type")> Public Property Shared_Type As String
    <JsonProperty("Filter-Type")> Public Property Filter_Type As String
    ''' <summary>
    ''' These speed limits are strings, so parse them before comparing. As text, "100" sorts below
    ''' "30" because '1' precedes '3'.
    ''' </summary>
    <JsonProperty("Max-Pump-Speed")> Public Property Max_Pump_Speed As String
    <JsonProperty("Min-Pump-Speed")> Public Property Min_Pump_Speed As String
    <JsonProperty("Max-Pump-RPM")> Public Property Max_Pump_RPM As String
    <JsonProperty("Min-Pump-RPM")> Public Property Min_Pump_RPM As String
    <JsonProperty("Priming-Enabled")> Public Property Priming_Enabled As String
    <JsonProperty("Alarms")> Public Property Alarms As OmnilogicAlarms()
End Class
