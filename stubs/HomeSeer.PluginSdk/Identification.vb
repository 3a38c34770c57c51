' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
' Namespace HomeSeer.PluginSdk.Devices.Identification: what kind of device or feature a ref is.
' Several members carry more than one name because the callers spell them more than one way; such
' names share one value.

Namespace HomeSeer.PluginSdk.Devices.Identification

    ''' <summary>
    ''' The API a device or feature answers to. Values are bits; the callers add them (513).
    ''' </summary>
    Public Enum EApiType
        Device = 0
        Feature = 1
        Sensor = 2
        Thermostat = 16
        TimerPlugin = 512
    End Enum

    ''' <summary>
    ''' Device types. Thermostat is 8, the number the callers store for a thermostat root.
    ''' </summary>
    Public Enum EDeviceType
        Generic = 0
        Unknown = 1
        Light = 2
        Sensor = 4
        Thermostat = 8
        Security_Misc_Device = 9
        Audio_HTCP = 10
        Network = 11
        Heartbeat = 12
        Media = 32
        Phone = 33
        Sprinkler = 34
    End Enum

    ''' <summary>
    ''' Feature types. 16 and 17 are the numbers the callers store for thermostat status and
    ''' control features, 32 for media and 256 for energy.
    ''' </summary>
    Public Enum EFeatureType
        Generic = 0
        Security = 2
        Thermostat = 16
        ThermostatStatus = 16
        StatusThermostat = 16
        ThermostatControl = 17
        ControlThermostat = 17
        Media = 32
        MediaInfo = 32
        Energy = 256
    End Enum

    ''' <summary>
    ''' Subtypes of a generic device.
    ''' </summary>
    Public Enum EGenericDeviceSubType
        Generic_Unspecified = 0
        Generic_Computer = 1
        Generic_Network_Device = 2
        Generic_Pdu = 3
    End Enum

    ''' <summary>
    ''' Subtypes of a generic feature.
    ''' </summary>
    Public Enum EGenericFeatureSubType
        Generic_Unspecified = 0
        Generic_Streaming_Audio = 1
        Generic_Streaming_Video = 2
        Generic_IO = 3
        OnOff = 4
    End Enum

    ''' <summary>
    ''' Subtypes of a media feature.
    ''' </summary>
    Public Enum EMediaFeatureSubType
        Play = 1
        Pause = 2
        [Stop] = 3
        Next_Track = 4
        Prev_Track = 5
        Mute = 6
        Shuffle = 7
        Repeat = 8
        Song_Text = 9
        Source_Text = 10
        Genre_Text = 11
        Artist_Text = 12
        Album_Art_URL = 13
        Album_Art_URL_Internal = 14
        Running_Time = 15
    End Enum

    ''' <summary>
    ''' Subtypes of a thermostat control feature. HoldMode is the value the callers treat as "not set";
    ''' the callers also store 2 for the cooling setpoint and 3 for the mode.
    ''' </summary>
    Public Enum EThermostatControlFeatureSubType
        HoldMode = 0
        Heat_Setpoint = 1
        HeatSetPoint = 1
        SetHeat = 1
        Cool_Setpoint = 2
        CoolSetPoint = 2
        SetCool = 2
        HvacMode = 3
        HVAC_Mode = 3
        Mode = 3
        FanMode = 4
        Fan_Mode = 4
        Setpoint_Set = 5
        HumiditySetpoint = 6
        Standby = 7
        Variable_Heating_X = 8
        Variable_Cooling_X = 9
        Dry_Backup_Heating_X = 10
        Load_Level_Cooling_X = 11
        Deadband = 12
        Setback = 13
        Global_Heat_Cool_Setpoint = 14
        Auto_Changeover_Deadband = 15
        Minimum_Heat_Setpoint = 16
        Maximum_Cool_Setpoint = 17
        Minimum_Cool_Setpoint = 18
    End Enum

    ''' <summary>
    ''' Subtypes of a thermostat status feature. UnInitialized is the value the callers treat as "not set";
    ''' the callers also store 0 for a temperature, 6 for the operating state and 7 for the fan status.
    ''' </summary>
    Public Enum EThermostatStatusFeatureSubType
        UnInitialized = -1
        Temperature = 0
        Air_Temperature = 0
        Humidity = 1
        Heating_1 = 2
        Cooling_1 = 3
        Variable_Heating_Level = 4
        Variable_Cooling_Level = 5
        OperatingState = 6
        HVAC_Operating_State = 6
        State = 6
        FanStatus = 7
        Setpoint = 8
        Backup_Heating_Level = 9
    End Enum

    ''' <summary>
    ''' Subtypes of an energy feature.
    ''' </summary>
    Public Enum EEnergyFeatureSubType
        kWh = 1
        Watts = 2
        Voltage = 3
        Current = 4
        Power_Factor = 5
    End Enum

    ''' <summary>
    ''' Whether a ref is a device (the parent) or a feature (a child).
    ''' </summary>
    Public Enum ERelationship
        Device = 2
        Feature = 4
    End Enum

    ''' <summary>
    ''' The type of a device or feature: its API, type and subtype numbers.
    ''' </summary>
    <Serializable>
    Public Class TypeInfo

        Public Property ApiType As EApiType
        Public Property Type As Integer
        Public Property SubType As Integer
        Public Property SubTypeDescription As String = ""

        Public Sub New()
        End Sub

    End Class

End Namespace
