''' <summary>
''' With no access modifier these classes are Friend and visible only within this assembly.
''' </summary>
Class VenstarVersion
    ''' <summary>
    ''' Newtonsoft maps the JSON key to this property through the attribute; being an Integer, a
    ''' missing key leaves 0, so a reply without it cannot be told apart from version 0.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("api_ver")>
    Public Property Api_ver As Integer
    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String
End Class
Class VenstarSensors
    ''' <summary>
    ''' A reply without this key leaves the array Nothing rather than empty, so callers must check
    ''' for Nothing before looping.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("sensors")>
    Public Property Sensors As VenstarSensor()
End Class
''' <summary>
''' The measurement properties are typed Object, so each one keeps whatever JSON token arrives, and
''' any key a sensor does not report stays Nothing.
''' </summary>
Class VenstarSensor
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    ''' <summary>
    ''' Newtonsoft stores a JSON integer here as a Long and a fractional number as a Double, so 72
    ''' and 72.5 arrive as different types; callers need a conversion such as CDbl before doing
    ''' arithmetic.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("temp")>
    Public Property Temp As Object
    <Newtonsoft.Json.JsonProperty("hum")>
    Public Property Hum As Object
    <Newtonsoft.Json.JsonProperty("intensity")>
    Public Property Intensity As Object
    <Newtonsoft.Json.JsonProperty("iaq")>
    Public Property Iaq As Object
    <Newtonsoft.Json.JsonProperty("co2")>
    Public Property Co2 As Object
    <Newtonsoft.Json.JsonProperty("battery")>
    Public Property Battery As Object
    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String
End Class
Class VenstarAlerts
    ''' <summary>
    ''' On reading, Newtonsoft falls back to a case-insensitive name match, so the capital letter
    ''' matters mainly for the exact key written on serialization.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("Alerts")>
    Public Property Alerts As VenstarAlert()
End Class
Class VenstarAlert
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    ''' <summary>
    ''' A missing key leaves False, so an absent flag reads the same as an inactive alert.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("active")>
    Public Property Active As Boolean
End Class
Class VenstarRuntimes
    ''' <summary>
    ''' The JSON key "Runtimes" differs from the property name Runtime, so code that serializes this
    ''' class must keep the attribute.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("Runtimes")>
    Public Property Runtime As VenstarRuntime()
End Class
Class VenstarRuntime
    ''' <summary>
    ''' A value outside the Int32 range makes deserialization fail for the whole history; a missing
    ''' key leaves 0.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("ts")>
    Public Property Ts As Integer
    ''' <summary>
    ''' Like Ts, each counter below is an Integer, so a missing stage key reads as 0.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("heat1")>
    Public Property Heat1 As Integer
    <Newtonsoft.Json.JsonProperty("heat2")>
    Public Property Heat2 As Integer
    <Newtonsoft.Json.JsonProperty("cool1")>
    Public Property Cool1 As Integer
    <Newtonsoft.Json.JsonProperty("cool2")>
    Public Property Cool2 As Integer
    <Newtonsoft.Json.JsonProperty("aux1")>
    Public Property Aux1 As Integer
    <Newtonsoft.Json.JsonProperty("aux2")>
    Public Property Aux2 As Integer
    <Newtonsoft.Json.JsonProperty("fc")>
    Public Property Fc As Integer
    <Newtonsoft.Json.JsonProperty("ov")>
    Public Property Ov As Integer
End Class
''' <summary>
''' By default Newtonsoft ignores JSON keys that have no matching property here, and any property
''' whose key is absent keeps its default.
''' </summary>
Class VenstarInfo
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    <Newtonsoft.Json.JsonProperty("mode")>
    Public Property Mode As Object
    <Newtonsoft.Json.JsonProperty("state")>
    Public Property State As Object
    <Newtonsoft.Json.JsonProperty("fan")>
    Public Property Fan As Object
    <Newtonsoft.Json.JsonProperty("fanstate")>
    Public Property Fanstate As Object
    <Newtonsoft.Json.JsonProperty("tempunits")>
    Public Property Tempunits As TemperatureUnits
    <Newtonsoft.Json.JsonProperty("schedule")>
    Public Property Schedule As Object
    <Newtonsoft.Json.JsonProperty("schedulepart")>
    Public Property Schedulepart As Object
    <Newtonsoft.Json.JsonProperty("away")>
    Public Property Away As Object
    <Newtonsoft.Json.JsonProperty("holiday")>
    Public Property Holiday As Object
    <Newtonsoft.Json.JsonProperty("override")>
    Public Property Override As Object
    ''' <summary>
    ''' An Integer, so a missing key leaves 0 rather than Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("overridetime")>
    Public Property Overridetime As Integer
    <Newtonsoft.Json.JsonProperty("forceunocc")>
    Public Property Forceunocc As Object
    <Newtonsoft.Json.JsonProperty("spacetemp")>
    Public Property Spacetemp As Object
    <Newtonsoft.Json.JsonProperty("heattemp")>
    Public Property Heattemp As Object
    <Newtonsoft.Json.JsonProperty("cooltemp")>
    Public Property Cooltemp As Object
    <Newtonsoft.Json.JsonProperty("cooltempmin")>
    Public Property Cooltempmin As Object
    <Newtonsoft.Json.JsonProperty("cooltempmax")>
    Public Property Cooltempmax As Object
    <Newtonsoft.Json.JsonProperty("heattempmin")>
    Public Property Heattempmin As Object
    <Newtonsoft.Json.JsonProperty("heattempmax")>
    Public Property Heattempmax As Object
    <Newtonsoft.Json.JsonProperty("setpointdelta")>
    Public Property Setpointdelta As Object
    <Newtonsoft.Json.JsonProperty("activestage")>
    Public Property Activestage As Object
    <Newtonsoft.Json.JsonProperty("hum_active")>
    Public Property Hum_active As Object
    <Newtonsoft.Json.JsonProperty("hum")>
    Public Property Hum As Object
    <Newtonsoft.Json.JsonProperty("hum_setpoint")>
    Public Property Hum_setpoint As Object
    <Newtonsoft.Json.JsonProperty("dehum_setpoint")>
    Public Property Dehum_setpoint As Object
    ''' <summary>
    ''' The number here corresponds to a ThermostatControlModes value; for example, 2 corresponds to
    ''' HeatOnly.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("availablemodes")>
    Public Property Availablemodes As Object

    ''' <summary>
    ''' The enums are nested, so code outside this class names them as VenstarInfo.AwayStatus and so
    ''' on.
    ''' </summary>
    Public Enum AwayStatus
        Home = 0
        Away = 1
    End Enum

    Public Enum FanSettings
        Auto = 0
        ''' <summary>
        ''' On is wrapped in brackets because it is a Visual Basic keyword and would otherwise not
        ''' compile as a member name.
        ''' </summary>
        [On] = 1
    End Enum

    Public Enum FanStates
        Off = 0
        [On] = 1
    End Enum

    Public Enum Forceunoccs
        Off = 0
        [On] = 1
    End Enum

    Public Enum HolidayStates
        NoHoliday = 0
        ObservingHoliday = 1
    End Enum

    Public Enum OverrideStates
        Off = 0
        [On] = 1
    End Enum

    ''' <summary>
    ''' The four day parts are numbered consecutively in daily order, starting from 0.
    ''' </summary>
    Public Enum ScheduleParts
        Morning = 0
        Day = 1
        Evening = 2
        Night = 3
        ''' <summary>
        ''' &amp;HFF is 255, which sits outside the 0 to 3 range of the day parts.
        ''' </summary>
        Inactive = &HFF
    End Enum

    Public Enum ScheduleStates
        Disabled = 0
        Enabled = 1
    End Enum

    ''' <summary>
    ''' Among these enums, only this one is used directly as a property type in this file; the
    ''' others describe values that are held as Object.
    ''' </summary>
    Public Enum TemperatureUnits
        F = 0
        C = 1
    End Enum

    Public Enum ThermostatControlModes
        AllModes = 0
        HeatCoolOnly = 1
        HeatOnly = 2
        CoolOnly = 3
    End Enum

    Public Enum ThermostatModes
        Off = 0
        Heat = 1
        Cool = 2
        Auto = 3
    End Enum

    Public Enum ThermostatStates
        Idle = 0
        Heating = 1
        Cooling = 2
        Lockout = 3
        ''' <summary>
        ''' Error is likewise bracketed because it is a Visual Basic keyword.
        ''' </summary>
        [Error] = 4
    End Enum
End Class
