' Plain data classes that Newtonsoft.Json fills from JSON about watering runs, zones and
' controller status. Each property is bound to a camelCase key through JsonProperty, so the VB
' property name and its case do not have to match the JSON. The classes nest: watering settings
' hold an advanced program, which holds a run-time group, while scheduled and past runs hold
' HydrawiseRun objects whose times and status are further nested objects. A key that is absent
' leaves the property at its default: 0, False or Nothing.
Option Explicit On
Imports Newtonsoft.Json


#Region "Hydrawise"

Class HydrawiseWateringSettings

    <JsonProperty("fixedWateringAdjustment")>
    Public Property FixedWateringAdjustment As Integer

    <JsonProperty("cycleAndSoakSettings")>
    Public Property cycleAndSoakSettings As Object
    <JsonProperty("advancedProgram")>
    Public Property AdvancedProgram As HydrawiseAdvancedProgram

End Class
Class HydrawiseAdvancedProgram
    <JsonProperty("advancedProgramId")>
    Public Property advancedProgramId As Integer
    <JsonProperty("runTimeGroup")>
    Public Property RunTimeGroup As HydrawiseRunTimeGroup
End Class
Class HydrawiseRunTimeGroup
    <JsonProperty("id")>
    Public Property Id As Integer
    <JsonProperty("duration")>
    Public Property Duration As Integer
End Class

Class HydrawiseScheduledRuns
    <JsonProperty("summary")>
    Public Property Summary As String
    <JsonProperty("currentRun")>
    Public Property CurrentRun As HydrawiseRun
    <JsonProperty("nextRun")>
    Public Property NextRun As Object
    <JsonProperty("status")>
    Public Property Status As String
End Class

Class HydrawisePastRuns
    <JsonProperty("lastRun")>
    Public Property lastRun As HydrawiseRun
    <JsonProperty("runs")>
    Public Property Runs As HydrawiseRun()
End Class

Class HydrawiseRun

    <JsonProperty("id")>
    Public Property Id As String

    <JsonProperty("startTime")>
    Public Property StartTime As HydrawiseTime

    <JsonProperty("endTime")>
    Public Property EndTime As HydrawiseTime

    <JsonProperty("normalDuration")>
    Public Property NormalDuration As Integer

    <JsonProperty("duration")>
    Public Property Duration As Integer

    <JsonProperty("remainingTime")>
    Public Property RemainingTime As Integer

    <JsonProperty("status")>
    Public Property Status As HydrawiseZoneValueLabel
End Class





Class HydrawiseZoneStatus

    <JsonProperty("relativeWaterBalance")>
    Public Property RelativeWaterBalance As Integer

    <JsonProperty("suspendedUntil")>
    Public Property SuspendedUntil As HydrawiseTime

End Class

Class HydrawiseSuspension
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("startTime")>
    Public Property StartTime As HydrawiseTime
    <JsonProperty("endTime")>
    Public Property EndTime As HydrawiseTime
End Class

Class HydrawiseZoneRunSummary
    <JsonProperty("weekly")>
    Public Property Weekly As HydrawiseRunSummary

End Class

Class HydrawiseRunSummary
    <JsonProperty("startWeek")>
    Public Property StartWeek As Integer

    <JsonProperty("endWeek")>
    Public Property EndWeek As Integer

    <JsonProperty("year")>
    Public Property Year As Integer

    <JsonProperty("zoneRunSummaryDetails")>
    Public Property ZoneRunSummaryDetails As HydrawiseZoneRunSummaryDetails
End Class

Class HydrawiseZoneRunSummaryDetails
    <JsonProperty("totalNormalRunTime")>
    Public Property totalNormalRunTime As Integer

    <JsonProperty("totalActualRunTime")>
    Public Property totalActualRunTime As Integer

    <JsonProperty("totalWaterVolume")>
    Public Property totalWaterVolume As HydrawiseSensorValueUnit
End Class
Class HydrawiseControllerStatus
    <JsonProperty("summary")>
    Public Property Summary As String
    <JsonProperty("online")>
    Public Property Online As Boolean
    <JsonProperty("actualWaterTime")>
    Public Property ActualWaterTime As HydrawiseWaterTime

    <JsonProperty("normalWaterTime")>
    Public Property NormalWaterTime As HydrawiseWaterTime

    <JsonProperty("lastContact")>
    Public Property LastContact As HydrawiseTime


End Class

''' <summary>
''' Wraps the number because the JSON sends it as an object with a "value" key, not as a bare
''' number.
''' </summary>
Class HydrawiseWaterTime
    <JsonProperty("value")>
    Public Property Value As Integer
End Class

Class HydrawisePermittedStartTimes
    <JsonProperty("id")>
    Public Property Id As Integer
    <JsonProperty("time")>
    Public Property Time As String
    <JsonProperty("wateringDays")>
    Public Property WateringDays() As Object()
End Class


#End Region
