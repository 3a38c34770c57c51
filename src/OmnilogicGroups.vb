' Holds a group's system identifier and state text as read from JSON.
Imports Newtonsoft.Json

Class OmnilogicGroups

    <JsonProperty("systemId")>
    Public Property SystemId As String

    <JsonProperty("groupState")>
    Public Property GroupState As String

End Class
