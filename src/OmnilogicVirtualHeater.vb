' Maps a virtual heater's configuration and set-point data from JSON onto string properties, so
' the current set point and the settable temperature limits must be parsed before any comparison
' or arithmetic.
Imports Newtonsoft.Json

Class OmnilogicVirtualHeater

    <JsonProperty("System-Id")>
    Public Property System_Id As String

    ''' <summary>
    ''' System-Id above and systemId here are distinct JSON keys, so each fills its own property.
    ''' </summary>
    <JsonProperty("systemId")>
    Public Property SystemId As String

    <JsonProperty("Name")>
    Public Property Name As String

    <JsonProperty("Type")>
    Public Property [Type] As String

    <JsonProperty("Heater-Type")>
    Public Property Heater_Type As String

    <JsonProperty("enabled")>
    Public Property Enabled As String

    <JsonProperty("Priority")>
    Public Property Priority As String

    <JsonProperty("Run-For-Priority")>
    Public Property Run_For_Priority As String

    <JsonProperty("Shared-Equipment-System-ID")>
    Public Property Shared_Equipment_System_ID As String

    <JsonProperty("Current-Set-Point")>
    Public Property Current_Set_Point As String

    <JsonProperty("Max-Water-Temp")>
    Public Property Max_Water_Temp As String

    <JsonProperty("Min-Settable-Water-Temp")>
    Public Property Min_Settable_Water_Temp As String

    <JsonProperty("Max-Settable-Water-Temp")>
    Public Property Max_Settable_Water_Temp As String

    ''' <summary>
    ''' The lowercase enable key is separate from enabled above and fills its own property.
    ''' </summary>
    <JsonProperty("enable")>
    Public Property Enable As String
End Class
