' Defines the object shape that Newtonsoft.Json fills from a tank device JSON payload.
' TankUtilityDevice is the root and holds only the value under the "device" key.
' TankUtilityDeviceProperties carries that object's fields and nests TankUtilityConsumptionType, a
' TankUtilityReading for "lastReading" and an array of TankUtilityTelemetry. Each property is
' bound by the exact string in its JsonProperty attribute, not by its VB name, so editing an
' attribute string changes which key is read.
Imports Newtonsoft.Json

Class TankUtilityDevice
    ''' <summary>
    ''' Deserializing a response into this class reads only the top-level "device" key, and Device
    ''' stays Nothing if that key is absent.
    ''' </summary>
    <JsonProperty("device")>
    Public Property Device As TankUtilityDeviceProperties
End Class

Class TankUtilityDeviceProperties


    '     {
    '"device": {
    '    "account_id": null,
    '    "fuel_type": "PROPANE",
    '    "fuel_dealer_id": null,
    '    "connection_type": "tu-gen2",
    '    "product_id	": "tank-utility-smart",
    '    "product_name": "Smart Propane Monitor",
    '    "supplier_id": "tank-utility-v2",
    '    "status": "active",
    '    "capacity": 0,
    '    "orientation": "vertical",
    '    "consumption_types": "cooking",
    '    "consumption_type": {
    '        "backup_heating": false,
    '        "bulk_storage": false,
    '        "commercial_industrial": false,
    '        "cooking": false,
    '        "fireplace": false,
    '        "generator": false,
    '        "heating": false,
    '        "hot_water": false,
    '        "laundry_dryer": false,
    '        "pool": false,
    '        "retail_fill_up": false
    '    },
    '    "battery_warn": false,
    '    "battery_crit": false,
    '    "battery_level": "high",
    '    "average_consumption": 1.25,
    '    "estimated_fill_date": null,
    '    "fixed_transmission_time": 0,
    '    "reading_interval": 3600,
    '    "transmission_interval": "0,4,8,12,16,20",
    '    "threshold_1": 512,
    '    "threshold_2": 1024,
    '    "change_of_valu": 10,
    '    "lastReading": {
    '        "notes": "",
    '        "time": 1614309643000,
    '        "percent": 100,
    '        "data35": "0",
    '        "currentTemp": 51,
    '        "relay1": "1",
    '        "voltage": 5000,
    '        "evt": 11,
    '        "temp": "`",
    '        "enterprise": "NA",
    '        "watchdog": "1"
    '    },
    '    "telemetry": [
    '        {
    '            "attempt_no": 0,
    '            "chn\t": 5,
    '            "cipher": 0,
    '            "ecn": 2,
    '            "http_status_code": 200,
    '            "modem_ram": 53344,
    '            "module_temp": 9,
    '            "module_voltage": 4949,
    '            "rssi": -65,
    '            "time_to_conn": 22.534,
    '            "tlm_time": 211,
    '            "type": "tu-gen2"
    '        }
    '    ]
    '}
    '}
    <JsonProperty("device_id")> Public Property Device_id As String
    <JsonProperty("short_device_id")> Public Property Short_device_id As String
    ''' <summary>
    ''' Typed as Object because the sample shows null here, so the serializer stores whatever token
    ''' arrives and callers must check for Nothing and for the runtime type.
    ''' </summary>
    <JsonProperty("account_id")> Public Property Account_id As Object
    <JsonProperty("fuel_type")> Public Property Fuel_type As String
    <JsonProperty("fuel_dealer_id")> Public Property Fuel_dealer_id As Object
    <JsonProperty("connection_type")> Public Property Connection_type As String
    ''' <summary>
    ''' The key string ends in a tab character, matching the sample key written as "product_id"
    ''' followed by a tab. A payload key without that tab does not bind here, and Product_id stays
    ''' Nothing.
    ''' </summary>
    <JsonProperty("product_id" & vbTab)> Public Property Product_id As String
    <JsonProperty("product_name")> Public Property Product_name As String
    <JsonProperty("supplier_id")> Public Property Supplier_id As String
    <JsonProperty("status")> Public Property Status As String
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("address")> Public Property Address As String
    ''' <summary>
    ''' Integer properties like this default to 0 when the key is missing, so a 0 can mean a
    ''' reported zero or an absent field.
    ''' </summary>
    <JsonProperty("capacity")> Public Property Capacity As Integer
    <JsonProperty("orientation")> Public Property Orientation As String
    <JsonProperty("consumption_types")> Public Property Consumption_types As String
    ''' <summary>
    ''' Holds the per-use flags as a nested object, separate from the Consumption_types string
    ''' above. Nothing here keeps the two in step.
    ''' </summary>
    <JsonProperty("consumption_type")> Public Property consumption_type As TankUtilityConsumptionType
    <JsonProperty("battery_warn")> Public Property Battery_warn As Boolean
    <JsonProperty("battery_crit")> Public Property Battery_crit As Boolean
    <JsonProperty("battery_level")> Public Property Battery_level As String
    <JsonProperty("average_consumption")> Public Property Average_consumption As Double
    <JsonProperty("estimated_fill_date")> Public Property Estimated_fill_date As Object
    <JsonProperty("fixed_transmission_time")> Public Property Fixed_transmission_time As Integer
    <JsonProperty("reading_interval")> Public Property Reading_interval As Integer
    ''' <summary>
    ''' Kept as the raw comma-separated string, for example "0,4,8,12,16,20", and splitting it into
    ''' numbers is left to the caller.
    ''' </summary>
    <JsonProperty("transmission_interval")> Public Property Transmission_interval As String
    <JsonProperty("threshold_1")> Public Property Threshold_1 As Integer
    <JsonProperty("threshold_2")> Public Property Threshold_2 As Integer
    ''' <summary>
    ''' The JSON key is spelled "change_of_valu" without a final e, so the attribute must keep that
    ''' spelling even though the property name is complete.
    ''' </summary>
    <JsonProperty("change_of_valu")> Public Property Change_of_value As Integer
    <JsonProperty("lastReading")> Public Property LastReading As TankUtilityReading
    ''' <summary>
    ''' Gets one TankUtilityTelemetry per array element, in payload order. It is Nothing, not an
    ''' empty array, when the key is absent.
    ''' </summary>
    <JsonProperty("telemetry")> Public Property Telemetry As TankUtilityTelemetry()

End Class

Class TankUtilityTelemetry
    '    "telemetry": [
    '        {
    '            "attempt_no": 0,
    '            "chn\t": 5,
    '            "cipher": 0,
    '            "ecn": 2,
    '            "http_status_code": 200,
    '            "modem_ram": 53344,
    '            "module_temp": 9,
    '            "module_voltage": 4949,
    '            "rssi": -65,
    '            "time_to_conn": 22.534,
    '            "tlm_time": 211,
    '            "type": "tu-gen2"
    '        }
    '    ]
    '}
    '}
    <JsonProperty("attempt_no")> Public Property Attempt_no As Integer
    ''' <summary>
    ''' Like Product_id, this key ends in a tab, matching "chn\t" in the sample. If the payload key
    ''' lacks the tab, Chn stays 0.
    ''' </summary>
    <JsonProperty("chn" & vbTab)> Public Property Chn As Integer
    <JsonProperty("cipher")> Public Property Cipher As Integer
    <JsonProperty("ecn")> Public Property Ecn As Integer
    <JsonProperty("http_status_code")> Public Property Http_status_code As Integer
    <JsonProperty("modem_ram")> Public Property Modem_ram As Integer
    <JsonProperty("module_temp")> Public Property Module_temp As Integer
    <JsonProperty("module_voltage")> Public Property Module_voltage As Integer
    <JsonProperty("rssi")> Public Property Rssi As Integer
    ''' <summary>
    ''' This key is not in the sample payload, so Ssid stays Nothing for responses shaped like it.
    ''' </summary>
    <JsonProperty("ssid")> Public Property Ssid As String
    ''' <summary>
    ''' Typed as Double because the sample value has a fraction, 22.534.
    ''' </summary>
    <JsonProperty("time_to_conn")> Public Property Time_to_conn As Double
    <JsonProperty("tlm_time")> Public Property Tlm_time As Integer
    ''' <summary>
    ''' The brackets are needed because Type is a reserved word in Visual Basic. The JSON key is
    ''' still the plain "type".
    ''' </summary>
    <JsonProperty("type")> Public Property [type] As String

End Class

''' <summary>
''' Each flag is a Boolean, so a flag missing from the payload reads as False, the same as an
''' explicit false.
''' </summary>
Class TankUtilityConsumptionType
    <JsonProperty("backup_heating")> Public Property Backup_heating As Boolean
    <JsonProperty("bulk_storage")> Public Property Bulk_storage As Boolean
    <JsonProperty("commercial_industrial")> Public Property Commercial_industrial As Boolean
    <JsonProperty("cooking")> Public Property Cooking As Boolean
    <JsonProperty("fireplace")> Public Property Fireplace As Boolean
    <JsonProperty("generator")> Public Property Generator As Boolean
    <JsonProperty("heating")> Public Property Heating As Boolean
    <JsonProperty("hot_water")> Public Property Hot_water As Boolean
    <JsonProperty("laundry_dryer")> Public Property Laundry_dryer As Boolean
    <JsonProperty("pool")> Public Property Pool As Boolean
    <JsonProperty("retail_fill_up")> Public Property Retail_fill_up As Boolean

End Class
