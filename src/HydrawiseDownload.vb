' Plain data classes that mirror a nested JSON document so Newtonsoft.Json can deserialize it in
' one call into a HydrawiseDownload. The path runs from data to me to an array of controllers, and
' each controller carries its hardware, events, sensors, zones and status. Every property is bound
' by its JsonProperty name rather than its VB name. Any key absent from the JSON leaves its
' property at Nothing or zero, so callers must check arrays and nested objects before walking
' them.
Imports Newtonsoft.Json

Class HydrawiseDownload
    <JsonProperty("data")> Public Property Data As HydrawiseData
End Class
Class HydrawiseData
    ''' <summary>
    ''' The name is bracketed because Me is a VB keyword; the JSON key "me" still binds through the
    ''' attribute.
    ''' </summary>
    <JsonProperty("me")> Public Property [Me] As HydrawiseMe
End Class
Class HydrawiseMe

    ''' <summary>
    ''' The capitalised key still matches a lowercase "controllers" because Newtonsoft falls back to
    ''' a case-insensitive match when no exact name is found.
    ''' </summary>
    <JsonProperty("Controllers")> Public Property Controllers As HydrawiseController()

End Class
Class HydrawiseController
    <JsonProperty("id")> Public Property Id As Integer
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("events")> Public Property Events As HydrawiseEvent()
    <JsonProperty("softwareVersion")> Public Property SoftwareVersion As String
    <JsonProperty("hardware")> Public Property Hardware As HydrawiseHardware
    <JsonProperty("lastContactTime")> Public Property LastContactTime As HydrawiseTime
    <JsonProperty("lastAction")> Public Property LastAction As HydrawiseTime
    ''' <summary>
    ''' This is a non-nullable Boolean, so an explicit JSON null here makes deserialization throw,
    ''' while a missing key leaves it False.
    ''' </summary>
    <JsonProperty("online")> Public Property Online As Boolean
    <JsonProperty("sensors")> Public Property Sensors As HydrawiseSensor()
    <JsonProperty("zones")> Public Property Zones As HydrawiseZone()
    <JsonProperty("permittedProgramStartTimes")> Public Property PermittedProgramStartTimes As HydrawisePermittedStartTimes()
    <JsonProperty("status")> Public Property Status As HydrawiseControllerStatus

End Class
Class HydrawiseEvent
    ''' <summary>
    ''' Event ids are read as Long, unlike the Integer ids elsewhere, so larger numbers fit here.
    ''' </summary>
    <JsonProperty("id")> Public Property Id As Long
    <JsonProperty("message")> Public Property Message As String
End Class
Class HydrawiseHardware
    <JsonProperty("serialNumber")> Public Property SerialNumber As String
    <JsonProperty("version")> Public Property Version As String
    <JsonProperty("status")> Public Property Status As String
    <JsonProperty("model")> Public Property Model As HydrawiseModel
    ''' <summary>
    ''' The JSON key "firmware" holds an array, which binds to this plural-named property.
    ''' </summary>
    <JsonProperty("firmware")> Public Property Firmwares As HydrawiseFirmware()
End Class
Class HydrawiseModel
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("description")> Public Property description As String
End Class
Class HydrawiseFirmware
    <JsonProperty("type")> Public Property Type As String
    <JsonProperty("version")> Public Property Version As String
End Class
Class HydrawiseTime
    <JsonProperty("value")> Public Property value As String
    ''' <summary>
    ''' Timestamp is an Integer, so a JSON number outside the Int32 range fails conversion.
    ''' </summary>
    <JsonProperty("timestamp")> Public Property Timestamp As Integer
End Class
Class HydrawiseSensor
    <JsonProperty("id")> Public Property Id As Integer
    <JsonProperty("flowSummary")> Public Property FlowSummary As HydrawiseFlowSummary
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("model")> Public Property Model As HydrawiseSensorModel
    <JsonProperty("status")> Public Property Status As HydrawiseSensorStatus
End Class
Class HydrawiseFlowSummary
    <JsonProperty("totalWaterVolume")> Public Property TotalWaterVolume As HydrawiseSensorValueUnit
End Class

Class HydrawiseSensorModel
    <JsonProperty("id")> Public Property Id As Integer
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("active")> Public Property Active As Boolean
    <JsonProperty("offLevel")> Public Property OffLevel As Integer
    <JsonProperty("offTimer")> Public Property OffTimer As Integer
    <JsonProperty("delay")> Public Property Delay As Integer
    <JsonProperty("divisor")> Public Property Divisor As Double
    <JsonProperty("flowRate")> Public Property FlowRate As Double

End Class
Class HydrawiseSensorStatus
    <JsonProperty("waterFlow")> Public Property WaterFlow As HydrawiseSensorValueUnit
    ''' <summary>
    ''' Declared as Object, this takes whatever token arrives: a JSON primitive becomes Boolean,
    ''' Long, Double or String, and an object or array becomes a Newtonsoft JToken.
    ''' </summary>
    <JsonProperty("active")> Public Property Active As Object
End Class
''' <summary>
''' Shared by the flow summary's total volume and the sensor status's water flow, and each pairs a
''' number with its unit string.
''' </summary>
Class HydrawiseSensorValueUnit
    <JsonProperty("value")> Public Property Value As Double
    <JsonProperty("unit")> Public Property Unit As String

End Class
Class HydrawiseZoneValueLabel
    <JsonProperty("value")> Public Property Value As Integer
    <JsonProperty("label")> Public Property Label As String
End Class
Class HydrawiseZone
    <JsonProperty("id")> Public Property Id As Integer
    <JsonProperty("number")> Public Property Number As HydrawiseZoneValueLabel
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("wateringSettings")> Public Property WateringSettings As HydrawiseWateringSettings
    <JsonProperty("scheduledRuns")> Public Property ScheduledRuns As HydrawiseScheduledRuns
    <JsonProperty("pastRuns")> Public Property pastRuns As HydrawisePastRuns
    <JsonProperty("status")> Public Property Status As HydrawiseZoneStatus
    ''' <summary>
    ''' Zone sensors reuse the controller-level sensor shape, so the same nested flow and status
    ''' data may appear here too.
    ''' </summary>
    <JsonProperty("sensors")> Public Property Sensors As HydrawiseSensor()
    <JsonProperty("suspensions")> Public Property Suspensions As HydrawiseSuspension()
    <JsonProperty("runSummary")> Public Property RunSummary As HydrawiseRunSummary()
End Class
