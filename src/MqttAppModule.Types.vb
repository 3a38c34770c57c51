Partial Module MqttAppModule

    ''' <summary>
    ''' Unknown is 0, so a new strTrigger has WhichTrigger set to Unknown until a kind is assigned.
    ''' </summary>
    Public Enum eTriggerType
        OneReceive = 1
        TwoTimeout = 2
        ThreeConnect = 3
        Unknown = 0
    End Enum

    ''' <summary>
    ''' As a structure it is copied on assignment and when passed ByVal, so setting Result on a copy
    ''' leaves the original unchanged.
    ''' </summary>
    Public Structure strTrigger
        Dim WhichTrigger As eTriggerType
        Dim UID As Integer
        Dim TrigObj As Object
        Dim Result As Boolean
    End Structure

    Public Enum HistorySaveOption
        OnlyMarked
        AllInSQLite
        AllInInfluxDB
    End Enum

    Public Enum ParentType
        JSON
        UserCreated
        Math
    End Enum

    Public Enum PayloadDecode
        Child
        Parent
        Both
    End Enum

    ''' <summary>
    ''' Values are implicit and positional, so inserting or reordering members renumbers every
    ''' member after it.
    ''' </summary>
    Public Enum Statistics
        BrokerStatus
        PublishCount
        PublishCountToday
        ReceiveAcceptedCount
        ReceiveAcceptedCountToday
        ReceiveNotAcceptedCount
        ReceiveNotAcceptedCountToday
        LastPublishTopic
        LastPublishPayload
        LastReceiveAcceptedTopic
        LastReceiveAcceptedPayload
        LastReceiveTopic
        LastReceivePayload
        LastReceiveTime
        ReceiveQueueSize
        MaxQueueSize
        AverageReceiveTime
        AverageReceiveInterval
        CpuPerMinute
    End Enum

    ''' <summary>
    ''' Numbering is implicit too: Button is 1 and Slider0 is 16. Adding new styles at the end keeps
    ''' the existing numbers.
    ''' </summary>
    Public Enum StatusTypes
        StatusOnly
        Button
        Number
        Text
        List
        ColorPicker
        ColorXY
        NumberChange
        Sign
        CSV
        ColorHSB
        Slider
        RGBW
        Ramp
        Toggle
        jpgFile
        Slider0
        Motion
        Binary
        StatusGraphicsOnly
        ClosedLoopToggle
        ClosedLoopSlider
        ListStatus
        PluginDeviceTopic
        Feature
        Status = StatusOnly
        Config = Number
        ' The numeric types of JSON express, as the other express path reads them: a dimmer is a
        ' Number, written on every message, and a range a Slider, written when it changes.
        Range = Slider
        Dimmer = Number
    End Enum

    ''' <summary>
    ''' Members count from 0 in declaration order, so a Transform whose RateInterval is never set
    ''' holds PerSecond, not None.
    ''' </summary>
    Public Enum RateIntervals
        PerSecond
        PerMinute
        PerHour
        None
    End Enum

    Public Structure Transform
        Dim RateDevice As Integer
        Dim RateSensitivity As Double
        Dim RateInterval As RateIntervals
        Dim AccumDevice As Integer
        Dim AccumReset As Integer
        Dim AccumMidnight As Double
        Dim Expression As String
        Dim FilterSensitivity As Double
    End Structure

    Public Structure Resource
        Dim CPU As TimeSpan
        Dim HandleCount As Long
        Dim NonpagedRAM As Long
        Dim PagedRAM As Long
        Dim VirtualRAM As Long
        Dim ThreadCount As Long
    End Structure

    ''' <summary>
    ''' EventArg holds a reference, so every copy of this structure shares the same message object.
    ''' </summary>
    Public Structure ReceiveQueueArgs
        Dim EventArg As MQTTnet.MqttApplicationMessage
        Dim Broker As Integer
    End Structure

    Public Structure TimeStamp
        Dim TopicMinSecs As Integer
        ''' <summary>
        ''' Until it is first set, this holds Date.MinValue, the default for an unset Date field.
        ''' </summary>
        Dim DateLastMessage As Date 'Date/time that the last message was received
    End Structure

    Public Structure MQTTMessage
        Dim Topic As String
        Dim Payload As String
        Dim Broker As Integer
        Dim Retain As Boolean
    End Structure

    ''' <summary>
    ''' Unknown is 0, so it is the value of any field of this type that has not been set.
    ''' </summary>
    Public Enum PoolEquipment
        Unknown
        EasyTouch
        Intellicenter
    End Enum

    Public Structure markers
        Dim Lat As String
        Dim Lon As String
        Dim LastUpdate As Date
    End Structure

    Public Structure VGPItem
        Dim MQTTKey As String 'Supplied by our user
        Dim HSValue As Double 'CRef constant reference to HS device
        Dim HSControl As String 'Value to send back to HS control
        Dim HSStatus As String 'Value to sent to HS scratch to show state
    End Structure

    Public Structure RelayRequest
        Dim Index As Integer
        Dim Commmand As String
    End Structure

    Public Structure SerialRequest
        Dim Index As Integer
        Dim Commmand As String
    End Structure

    Public Structure GeoFence
        Dim Row As String
        Dim Name As String
        Dim Lat As Double
        Dim Lon As Double
        Dim Distance As Double
    End Structure

    Public Structure Sign
        Dim Row As Integer
        Dim Color As String
        Dim Duration As Integer
        Dim ImageScale As Integer
        Dim Text As String
        Dim QOS As Byte
        Dim Retain As Boolean
        Dim History As Boolean
    End Structure

    Public Structure RefreshPair
        Dim Key As String
        Dim LastDate As String
        Dim Payload As String
    End Structure

    Public Enum PublishAllOption
        Disabled
        NonPluginDevices
        AllDevicesChange
        AllDevicesSetOrChange
        None = 0
        Off = 0
    End Enum

    Public Enum ExternalDatabaseOption
        InfluxDB
        InfluxDB2
        MySQL
        SQLServer
    End Enum

    Public Enum RecordType
        NonPlugin
        Child
        Parent
    End Enum

    Public Structure Postback
        Dim AspObject As Object
        Dim Data As String
        Dim AssociationTable As Boolean
    End Structure

    Public Enum ReturnTypes
        HTML
        Filename
    End Enum

    ''' <summary>
    ''' Misc bits as the code sets them: &amp;H10 is in DEFAULTMISC and cleared once a feature
    ''' gets a publish topic, &amp;H100 lets a feature be updated externally.
    ''' </summary>
    Public Enum EnumMisc
        HideWriteString = &H10
        ShowValues = &H100
    End Enum

    ''' <summary>
    ''' Values of gDefaultParentOption and gDefaultLocationOption as the radios store them: 1 is
    ''' the option that uses the default parent ref or the default floor and room.
    ''' </summary>
    Public Enum ParentOption
        Suppress = 1
    End Enum

    Public Enum eDefaultParentOption
        [Default] = 1
    End Enum

    Public Enum eDefaultLocationOption
        [Default] = 1
    End Enum

    Public Enum EnergyType
        No_Energy = 0
    End Enum

    ''' <summary>
    ''' MqttReport.StorePayload: 0 stores the payload in the device value, 1 in the device string.
    ''' </summary>
    Public Enum enumStorePayload
        NoStore = 0
        StorePayload = 1
    End Enum

    ''' <summary>
    ''' Tags pushed on gReceiveProtected and left in gReceiveProtected2. Like the literal tags
    ''' elsewhere they are negative, and each must differ from every other tag.
    ''' </summary>
    Public Enum PriorType
        MQTTReceiveDictionary = -3
        Parent = -4
        CheckExpressDuplicate = -5
        UpdateExpress = -6
    End Enum

    ''' <summary>
    ''' The bits of MqttReport.ChangeType, the same as the status flags.
    ''' </summary>
    Public Enum MyChange
        evValue = VALUECHANGE
        evValueSet = VALUESET
        evString = STRINGCHANGE
        evLog = LOGCHANGE
    End Enum

    ''' <summary>
    ''' gSubscribeOption: 0 subscribes to "#", which needs no new subscription when topics change.
    ''' </summary>
    Public Enum SubscribeOption
        None = 0
    End Enum

    Public Enum eBroker
        MQTT1
        ' Solar Assistant's messages come in as the first broker's: the receive path and the LWT
        ' topics know only the configured brokers' indexes.
        SOLAR = MQTT1
    End Enum
End Module
