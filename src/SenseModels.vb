' Holds plain data classes that Newtonsoft.Json fills from two kinds of JSON document: a real-time
' message carrying readings, device entries and nested aux and stats objects, and a trend summary
' with consumption, grid and cost figures. Each JsonProperty attribute binds a JSON key to a
' property, so the key, not the property name, must match the incoming text. Nested objects and
' arrays deserialize into the Friend classes here, reached through the properties of the public
' root classes.
Imports Newtonsoft.Json
Public Class SenseRealTimeModel
    <JsonProperty("payload")>
    Property payload As SensePayload
    <JsonProperty("type")>
    Property OType As String
End Class
Public Class SensePayload
    <JsonProperty("voltage")>
    Property Voltage As Double()
    <JsonProperty("frame")>
    Property Frame As Integer
    <JsonProperty("devices")>
    Friend Property Devices As SenseDevices()
    <JsonProperty("deltas")>
    Friend Property Deltas As Deltas()
    <JsonProperty("defaultCost")>
    Property DefaultCost As Double
    <JsonProperty("channels")>
    Property Channels As Double()
    <JsonProperty("hz")>
    Property Hz As Double
    <JsonProperty("w")>
    Property W As Double
    <JsonProperty("c")>
    Property C As Integer
    <JsonProperty("solar_w")>
    Property Solar_w As Double
    <JsonProperty("solar_c")>
    Property Solar_c As Integer
    <JsonProperty("_stats")>
    Friend Property O_stats As Stats
    <JsonProperty("aux")>
    Friend Property Aux As SenseSolar
    <JsonProperty("d_w")>
    Property D_w As Integer
    <JsonProperty("d_solar_w")>
    Property D_solar_w As Integer
    <JsonProperty("grid_w")>
    Property Grid_w As Integer
    <JsonProperty("solar_pct")>
    Property Solar_pct As Integer
    <JsonProperty("epoch")>
    Property Epoch As Integer
End Class
''' <summary>
''' One element of the payload's "devices" array; "tags" must be a JSON object read through Tags,
''' and "sd" a nested object read through Sd.
''' </summary>
Friend Class SenseDevices
    <JsonProperty("id")>
    Property Id As String
    <JsonProperty("name")>
    Property Name As String
    <JsonProperty("icon")>
    Property Icon As String
    <JsonProperty("tags")>
    Property Tags As Tags
    <JsonProperty("attrs")>
    Property Attrs As String()
    <JsonProperty("w")>
    Property W As Double
    <JsonProperty("sd")>
    Property Sd As Sd
    <JsonProperty("ao_w")>
    Property Ao_w As Double
    <JsonProperty("ao_st")>
    Property Ao_st As Boolean
End Class
''' <summary>
''' Holds four numbers, under the keys w, i, v and e, each as a Double.
''' </summary>
Friend Class Sd
    <JsonProperty("w")>
    Property W As Double
    <JsonProperty("i")>
    Property I As Double
    <JsonProperty("v")>
    Property v As Double
    <JsonProperty("e")>
    Property E As Double
End Class
Friend Class Deltas
    <JsonProperty("deltas")>
    Property Tags As String
End Class
Friend Class Tags
    <JsonProperty("tags")>
    Property mn As String
End Class
Friend Class SenseSolar
    <JsonProperty("solar")>
    Property Solar As Double()
End Class
Friend Class Stats
    <JsonProperty("brcv")>
    Property Brcv As Double
    <JsonProperty("mrcv")>
    Property Mrcv As Double
    <JsonProperty("msnd")>
    Property Msnd As Double
End Class
Public Class SenseTrendModel
    <JsonProperty("steps")>
    Property Steps As Integer
    <JsonProperty("start")>
    Property Start As String
    ''' <summary>
    ''' End is a reserved word in Visual Basic, so the "end" key is bound to Oend instead.
    ''' </summary>
    <JsonProperty("end")>
    Property Oend As String
    <JsonProperty("consumption")>
    Friend Property Consumption As Consumption
    <JsonProperty("total_cost")>
    Property Total_cost As Integer
    <JsonProperty("total_costs")>
    Property Total_costs As Integer()
    <JsonProperty("to_grid")>
    Property To_grid As Double
    <JsonProperty("from_grid")>
    Property From_grid As Double
    <JsonProperty("to_grid_cost")>
    Property To_grid_cost As Integer
    <JsonProperty("from_grid_cost")>
    Property From_grid_cost As Integer
    <JsonProperty("trend_text")>
    Property Trend_text As String
    <JsonProperty("usage_text")>
    Property Usage_text As String
    <JsonProperty("scale")>
    Property Scale As String
    <JsonProperty("solar_powered")>
    Property Solar_powered As Integer
    <JsonProperty("net_production")>
    Property Net_production As Double
    <JsonProperty("production_pct")>
    Property Production_pct As Integer
End Class
Friend Class Consumption
    <JsonProperty("total")>
    Property Total As String
    <JsonProperty("totals")>
    Property Totals As Double()
    <JsonProperty("devices")>
    Property Devices As SenseTrendDevice()
End Class
