' Holds the JSON "result" array when a response is deserialized into NexiaThermostats objects.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Class NexiaHouseThermostat
    <JsonProperty("result")>
    Public Property Result As NexiaThermostats()
End Class
