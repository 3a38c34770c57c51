' Wraps the VirtualHeater JSON object found under a heater's Operation key.
Imports Newtonsoft.Json

Class OmnilogicHeaterOperation
    <JsonProperty("VirtualHeater")>
    Public Property VirtualHeater As OmnilogicVirtualHeater
End Class
