' Data classes that let Newtonsoft.Json deserialize two JSON response shapes, one tagged Gen2 and
' one without. Each JsonProperty attribute binds a JSON key to the property below it. The Gen2
' wrappers hold one object containing parallel arrays of ids and records, while the other wrappers
' hold arrays of records directly. Properties typed Object accept whatever JSON token arrives and
' leave its interpretation to the caller.
Imports Newtonsoft.Json

Class PowerViewSingleShadeGen2
    <JsonProperty("Shade")>
    Property Shade() As PowerViewShadeDataGen2
End Class
''' <summary>
''' Unlike PowerViewDevices, the "Devices" key here maps to a single object, not an array.
''' </summary>
Class PowerViewDevicesGen2
    <JsonProperty("Devices")>
    Property Devices() As PowerViewDeviceGen2
End Class
''' <summary>
''' ShadeIds and ShadeData are separate arrays, and nothing here ties an id to its record, so
''' callers match them by position or by each record's Id.
''' </summary>
Class PowerViewDeviceGen2 ' devices  
    <JsonProperty("shadeIds")>
    Property ShadeIds() As Integer()
    <JsonProperty("shadeData")>
    Property ShadeData() As PowerViewShadeDataGen2()

End Class
Class PowerViewShadeDataGen2
    ''' <summary>
    ''' A missing key leaves Integer properties at 0 and Boolean ones at False, so a value of 0
    ''' cannot be told apart from an absent key.
    ''' </summary>
    <JsonProperty("id")>
    Property Id() As Integer
    <JsonProperty("type")>
    Property Type() As Integer
    <JsonProperty("capabilities")>
    Property Capabilities() As Integer
    <JsonProperty("batteryKind")>
    Property BatteryKind() As Integer
    <JsonProperty("smartPowerSupply")>
    Property smartPowerSupply() As PowerViewSmartPowerSupplyGen2
    <JsonProperty("batteryStatus")>
    Property BatteryStatus() As Integer
    <JsonProperty("batteryStrength")>
    Property BatteryStrength() As Integer
    <JsonProperty("roomId")>
    Property RoomId() As Integer
    <JsonProperty("firmware")>
    Property Firmware() As Object
    <JsonProperty("motor")>
    Property Motor() As Object
    <JsonProperty("name")>
    Property Name() As String
    <JsonProperty("groupId")>
    Property GroupId() As Integer
    <JsonProperty("positions")>
    Property Positions() As PowerViewPositionsGen2
    <JsonProperty("secondaryName")>
    Property SecondaryName() As String
    <JsonProperty("timedOut")>
    Property TimedOut() As Boolean
    <JsonProperty("order")>
    Property Order() As Integer
End Class
Class PowerViewSmartPowerSupplyGen2
    <JsonProperty("status")>
    Property Status() As Integer
    <JsonProperty("id")>
    Property Id() As Integer
    <JsonProperty("port")>
    Property Port() As Integer

End Class
''' <summary>
''' Two kind/value pairs, flattened; the meaning of each kind code is not defined here.
''' </summary>
Class PowerViewPositionsGen2
    <JsonProperty("posKind2")>
    Property PosKind2() As Integer
    <JsonProperty("position2")>
    Property Position2() As Integer
    <JsonProperty("posKind1")>
    Property PosKind1() As Integer
    <JsonProperty("position1")>
    Property Position1() As Integer

End Class
Class PowerViewDevices
    <JsonProperty("Devices")>
    Property Devices() As PowerViewDevice()

End Class
Class PowerViewDevice
    <JsonProperty("id")>
    Property Id() As Integer
    <JsonProperty("type")>
    Property Type() As Integer
    <JsonProperty("name")>
    Property Name() As String
    <JsonProperty("ptName")>
    Property PtName() As String
    <JsonProperty("motion")>
    Property Motion() As Object
    <JsonProperty("capabilities")>
    Property Capabilities() As Integer
    <JsonProperty("powerType")>
    Property powerType() As Integer
    <JsonProperty("batteryStatus")>
    Property BatteryStatus() As Object
    ''' <summary>
    ''' RoomId is a String here but an Integer in PowerViewShadeDataGen2, so code comparing the two
    ''' must convert one side.
    ''' </summary>
    <JsonProperty("roomId")>
    Property RoomId() As String
    <JsonProperty("firmware")>
    Property Firmware() As Object
    <JsonProperty("positions")>
    Property Positions() As PowerViewPositions
    <JsonProperty("signalStrength")>
    Property SignalStrength() As Integer
    <JsonProperty("bleName")>
    Property bleName() As String
    <JsonProperty("shadeGroupIds")>
    Property ShadeGroupIds() As Object
End Class
''' <summary>
''' Every field is Object, so numbers, nested objects or null all deserialize without a type error.
''' </summary>
Class PowerViewPositions
    <JsonProperty("primary")>
    Property Primary() As Object
    <JsonProperty("secondary")>
    Property Secondary() As Object
    <JsonProperty("tilt")>
    Property Tilt() As Object
    <JsonProperty("velocity")>
    Property Velocity() As Object
End Class
''' <summary>
''' Same single-object pattern as PowerViewDevicesGen2: RoomData and RoomIds are parallel arrays
''' inside one object.
''' </summary>
Class PowerViewRoomsGen2
    <JsonProperty("Rooms")>
    Property Rooms() As PowerViewRoomGen2

End Class
Class PowerViewRoomGen2
    <JsonProperty("roomData")>
    Property RoomData() As PowerViewRoomDataGen2()
    <JsonProperty("roomIds")>
    Property RoomIds() As Integer()
End Class
Class PowerViewRoomDataGen2
    <JsonProperty("colorId")>
    Property ColorId() As Integer
    <JsonProperty("iconId")>
    Property IconId() As Integer
    <JsonProperty("id")>
    Property Id() As Integer
    <JsonProperty("name")>
    Property Name() As String
    <JsonProperty("order")>
    Property Order() As Integer
    <JsonProperty("type")>
    Property Type() As Integer
    <JsonProperty("shadeGroups")>
    Property ShadeGroups As Object
End Class
Class PowerViewRooms
    <JsonProperty("Rooms")>
    Property Rooms() As PowerViewRoom()

End Class
