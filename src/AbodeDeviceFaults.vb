' Maps a device's fault indicators from JSON, each as an integer filled from the snake_case key
' named in its attribute.
Imports Newtonsoft.Json

Friend Class AbodeDeviceFaults


    ''' <summary>
    ''' The JsonProperty key, not the property name, decides which JSON field fills each property.
    ''' </summary>
    <JsonProperty("low_battery")>
    Public Property Low_battery As Integer

    <JsonProperty("tempered")>
    Public Property Tempered As Integer

    <JsonProperty("supervision")>
    Public Property Supervision As Integer

    <JsonProperty("out_of_order")>
    Public Property Out_of_order As Integer

    <JsonProperty("no_response")>
    Public Property No_response As Integer

    <JsonProperty("jammed")>
    Public Property Jammed As Integer

    <JsonProperty("zwave_fault")>
    Public Property Zwave_fault As Integer
End Class
