Imports Newtonsoft.Json

Class OmnilogicChlorinator

    <JsonProperty("systemId")>
    Public Property systemId As String

    <JsonProperty("operatingMode")>
    Public Property OperatingMode As String

    ''' <summary>
    ''' The JSON key contains a hyphen, which a Visual Basic identifier cannot, so the attribute
    ''' links it to an underscored name; Shared-Type below works the same way.
    ''' </summary>
    <JsonProperty("Timed-Percent")>
    Public Property Timed_Percent As String

    <JsonProperty("scMode")>
    Public Property ScMode As String

    <JsonProperty("chlrError")>
    Public Property ChlrError As String

    <JsonProperty("chlrAlert")>
    Public Property ChlrAlert As String

    <JsonProperty("avgSaltLevel")>
    Public Property AvgSaltLevel As String

    <JsonProperty("instantSaltLevel")>
    Public Property InstantSaltLevel As String

    <JsonProperty("status")>
    Public Property Status As String

    <JsonProperty("enable")>
    Public Property Enable As String

    <JsonProperty("Name")>
    Public Property Name As String

    <JsonProperty("Shared-Type")>
    Public Property Shared_Type As String

    <JsonProperty("Operation")>
    Public Property Operation As OmnilogicChlorinatorOperation()

    <JsonProperty("Alarms")>
    Public Property Alarms As OmnilogicAlarms()

End Class
