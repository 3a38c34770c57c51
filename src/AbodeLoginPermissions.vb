Imports Newtonsoft.Json

Class AbodeLoginPermissions

    <JsonProperty("third_party_devices")>
    Public Property Third_party_devices As String

    <JsonProperty("premium_streaming")>
    Public Property Premium_streaming As String

    <JsonProperty("guest_app")>
    Public Property Guest_app As String

    <JsonProperty("family_app")>
    Public Property Family_app As String

    <JsonProperty("multiple_accounts")>
    Public Property Multiple_accounts As String

    <JsonProperty("google_smart_home")>
    Public Property Google_smart_home As String

    <JsonProperty("nest")>
    Public Property Nest As String

    <JsonProperty("alexa")>
    Public Property Alexa As String

    <JsonProperty("ifttt")>
    Public Property Ifttt As String

    ''' <summary>
    ''' The no_ keys use the same mapping, and nothing here interprets their values.
    ''' </summary>
    <JsonProperty("no_associates")>
    Public Property No_associates As String

    <JsonProperty("no_contacts")>
    Public Property No_contacts As String

    <JsonProperty("no_devices")>
    Public Property No_devices As String

    <JsonProperty("no_ipcam")>
    Public Property No_ipcam As String

    <JsonProperty("no_quick_action")>
    Public Property No_quick_action As String

    <JsonProperty("no_automation")>
    Public Property No_automation As String

    <JsonProperty("media_storage")>
    Public Property Media_storage As String

    <JsonProperty("cellular_backup")>
    Public Property Cellular_backup As String

    ''' <summary>
    ''' Kept as text like the flags, so a duration such as 30 comes back as "30" and needs parsing
    ''' before any arithmetic.
    ''' </summary>
    <JsonProperty("cms_duration")>
    Public Property Cms_duration As String

    <JsonProperty("cms_included")>
    Public Property Cms_included As String

    <JsonProperty("has_automation")>
    Public Property Has_automation As String

    <JsonProperty("has_timeline")>
    Public Property Has_timeline As String

    <JsonProperty("send_email")>
    Public Property Send_email As String


End Class
