' Describes one entry of a chlorinator's Operation array, mapping capitalized, hyphenated keys
' such as System-Id and Chlorinator-Type by attribute onto underscored string properties.
Imports Newtonsoft.Json

Class OmnilogicChlorinatorOperation

    <JsonProperty("System-Id")>
    Public Property System_Id As String

    <JsonProperty("Name")>
    Public Property Name As String

    <JsonProperty("Type")>
    Public Property [Type] As String

    <JsonProperty("Chlorinator-Type")>
    Public Property Chlorinator_Type As String

    <JsonProperty("Enabled")>
    Public Property Enabled As String

End Class
