' Maps a heater's JSON state, enablement, name and alarms onto string properties, with its
' Operation entry deserialized into a nested object that holds the virtual heater.
Imports Newtonsoft.Json

Class OmnilogicHeater

    ''' <summary>
    '''     Gets Or sets the system identifier.
    ''' </summary>
    ''' <value>
    '''     The system identifier.
    ''' </value>
    <JsonProperty("systemId")>
    Public Property SystemId As String

    <JsonProperty("heaterState")>
    Public Property HeaterState As String

    <JsonProperty("enable")>
    Public Property Enable As String

    <JsonProperty("Shared-Type")>
    Public Property Shared_Type As String

    ''' <summary>
    ''' Unlike the chlorinator's Operation, this is a single object rather than an array, so the
    ''' JSON must carry an object under this key.
    ''' </summary>
    <JsonProperty("Operation")>
    Public Property Operation As OmnilogicHeaterOperation

    <JsonProperty("Name")>
    Public Property Name As String

    <JsonProperty("Alarms")>
    Public Property Alarms As OmnilogicAlarms()
End Class
