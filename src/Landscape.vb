' Plain data classes for Newtonsoft.Json, whose JsonProperty attributes map snake_case JSON keys
' onto the properties. OrbitLandscape holds the watering and soil values for one station.
' OrbitEventChangeMode describes a mode-change event, and its stations array deserializes into
' OrbitStations items. Time fields stay as String, and these classes do no parsing or checking of
' any value.
Imports Newtonsoft.Json

''' <summary>
''' Numeric fields left out of the JSON keep their default of 0, and string fields stay Nothing.
''' </summary>
Class OrbitLandscape
    <JsonProperty("station")>
    Public Property Station As Integer
    <JsonProperty("root_depth")>
    Public Property Root_depth As Integer
    <JsonProperty("max_allowable_depletion")>
    Public Property Max_allowable_depletion As Double
    <JsonProperty("pwp_depth")>
    Public Property Pwp_depth As Double
    <JsonProperty("permanent_wilting_point")>
    Public Property Permanent_wilting_point As Double
    <JsonProperty("allowable_soil_acc")>
    Public Property Allowable_soil_acc As Double
    <JsonProperty("field_capacity_depth")>
    Public Property Field_capacity_depth As Double
    <JsonProperty("replenishment_point")>
    Public Property Replenishment_point As Double
    <JsonProperty("plant_available_water")>
    Public Property Plant_available_water As Double
    <JsonProperty("max_runtime")>
    Public Property Max_runtime As Integer
    <JsonProperty("micro_climate")>
    Public Property Micro_climate As Double
    <JsonProperty("plant_factor")>
    Public Property Plant_factor As Double
    <JsonProperty("available_water")>
    Public Property Available_water As Double
    <JsonProperty("application_rate")>
    Public Property Application_rate As Double
    <JsonProperty("field_capacity")>
    Public Property Field_capacity As Double
    <JsonProperty("updated_at")>
    Public Property Updated_at As String
    ''' <summary>
    ''' Typed as Object so that any JSON shape fits; Newtonsoft hands back a JToken for objects and
    ''' arrays and a plain value for scalars.
    ''' </summary>
    <JsonProperty("distribution_uniformity")>
    Public Property Distribution_uniformity As Object
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("landscape_coefficient")>
    Public Property Landscape_coefficient As Double
    <JsonProperty("infiltration_rate")>
    Public Property Infiltration_rate As Double
    ''' <summary>
    ''' Like distribution_uniformity, callers must inspect the runtime type before use.
    ''' </summary>
    <JsonProperty("monthly_eto")>
    Public Property Monthly_eto As Object
    <JsonProperty("efficiency")>
    Public Property Efficiency As Double
    <JsonProperty("device_id")>
    Public Property Device_id As String
    <JsonProperty("readily_available_water")>
    Public Property Readily_available_water As Double
    <JsonProperty("created_at")>
    Public Property Created_at As String
    <JsonProperty("scheduling_multiplier")>
    Public Property Scheduling_multiplier As Double
End Class

Class OrbitEventChangeMode
    ''' <summary>
    ''' Brackets are needed because Event is a Visual Basic keyword.
    ''' </summary>
    <JsonProperty("event")>
    Public Property [Event] As String
    <JsonProperty("mode")>
    Public Property Mode As String
    <JsonProperty("program")>
    Public Property Program As String
    ''' <summary>
    ''' Stays Nothing when the key is absent, so callers should check before looping.
    ''' </summary>
    <JsonProperty("stations")>
    Public Property Stations As OrbitStations()
    <JsonProperty("device_id")>
    Public Property Device_id As String
    <JsonProperty("timestamp")>
    Public Property timestamp As String
End Class

''' <summary>
''' One entry per station in a mode-change event, pairing a station number with its run time.
''' </summary>
Class OrbitStations
    <JsonProperty("station")>
    Public Property Station As Integer
    <JsonProperty("run_time")>
    Public Property Run_time As Double
End Class
