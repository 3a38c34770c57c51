' Holds one CSAD unit's readings and settings as deserialized by Newtonsoft.Json, keeping pH and
' ORP as text alongside its list of alarms.
Imports Newtonsoft.Json

Class OmnilogicCSAD

    <JsonProperty("systemId")>
    Public Property SystemId As String

    <JsonProperty("ph")>
    Public Property Ph As String

    <JsonProperty("orp")>
    Public Property Orp As String

    <JsonProperty("status")>
    Public Property Status As String

    <JsonProperty("mode")>
    Public Property Mode As String

    <JsonProperty("Alarms")>
    Public Property Alarms As OmnilogicAlarms()

End Class
