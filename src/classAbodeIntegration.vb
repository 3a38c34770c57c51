' Defines the shape of one event record exchanged as JSON through Newtonsoft.Json. AbodeEvent
' stores every field as a String, and each property's JsonProperty attribute ties it to a
' snake_case key, so the VB names can differ from the wire names. Nothing here parses, converts or
' validates values: callers deserialize into AbodeEvent and convert the strings themselves.
Imports System
Imports Newtonsoft

''' <summary>
''' Declares no members. AbodeEvent below is a separate top-level class, not nested in this one.
''' </summary>
Class AbodeIntegration
End Class
''' <summary>
''' Keys missing from the incoming JSON leave the matching property as Nothing. Unmatched JSON keys
''' are ignored under Newtonsoft's default settings, so callers should null-check a field before
''' using it.
''' </summary>
Class AbodeEvent
    ''' <summary>
    ''' Renaming a VB property is harmless, but editing the string in its JsonProperty attribute
    ''' breaks the mapping to the JSON key.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("mac")>
    Property Mac As String
    <Newtonsoft.Json.JsonProperty("id")>
    Property Id As String
    ''' <summary>
    ''' Date is bracketed because it is a Visual Basic keyword. The value stays raw text, not a
    ''' parsed date.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("date")>
    Property [Date] As String
    <Newtonsoft.Json.JsonProperty("time")>
    Property Time As String
    ''' <summary>
    ''' A numeric JSON value here is kept in its string form, so comparing or sorting needs an
    ''' explicit conversion first.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("event_utc")>
    Property Event_utc As String
    <Newtonsoft.Json.JsonProperty("event_cid")>
    Property Event_cid As String
    <Newtonsoft.Json.JsonProperty("event_code")>
    Property Event_code As String
    <Newtonsoft.Json.JsonProperty("device_id")>
    Property Device_id As String
    <Newtonsoft.Json.JsonProperty("device_type_id")>
    Property Device_type_id As String
    <Newtonsoft.Json.JsonProperty("device_type")>
    Property Device_type As String
    ''' <summary>
    ''' Flag-like fields such as this one are strings, so checks must compare text rather than test
    ''' a Boolean.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("nest_has_motion")>
    Property Nest_has_motion As String
    <Newtonsoft.Json.JsonProperty("nest_has_sound")>
    Property Nest_has_sound As String
    <Newtonsoft.Json.JsonProperty("nest_has_person")>
    Property Nest_has_person As String
    <Newtonsoft.Json.JsonProperty("video_length")>
    Property Video_length As String
    <Newtonsoft.Json.JsonProperty("hasFaults")>
    Property HasFaults As String
    <Newtonsoft.Json.JsonProperty("device_name")>
    Property Device_name As String
    <Newtonsoft.Json.JsonProperty("file_path")>
    Property File_path As String
    <Newtonsoft.Json.JsonProperty("deep_link")>
    Property Deep_link As String
    <Newtonsoft.Json.JsonProperty("file_name")>
    Property File_name As String
    <Newtonsoft.Json.JsonProperty("file_size")>
    Property File_size As String
    <Newtonsoft.Json.JsonProperty("file_count")>
    Property File_count As String
    <Newtonsoft.Json.JsonProperty("file_is_del")>
    Property File_is_del As String
    <Newtonsoft.Json.JsonProperty("file_is_video")>
    Property File_is_video As String
    <Newtonsoft.Json.JsonProperty("event_type")>
    Property Event_type As String
    <Newtonsoft.Json.JsonProperty("severity")>
    Property Severity As String
    <Newtonsoft.Json.JsonProperty("pos")>
    Property Pos As String
    <Newtonsoft.Json.JsonProperty("color")>
    Property Color As String
    <Newtonsoft.Json.JsonProperty("person")>
    Property Person As String
    <Newtonsoft.Json.JsonProperty("package")>
    Property Package As String
    ''' <summary>
    ''' The casing of the VB name has no effect on mapping; the attribute alone decides the key.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("pet")>
    Property pet As String
    <Newtonsoft.Json.JsonProperty("unknown_face")>
    Property Unknown_face As String
    <Newtonsoft.Json.JsonProperty("known_face")>
    Property Known_face As String
    <Newtonsoft.Json.JsonProperty("is_alarm")>
    Property Is_alarm As String
    <Newtonsoft.Json.JsonProperty("icon")>
    Property Icon As String
    <Newtonsoft.Json.JsonProperty("user_id")>
    Property User_id As String
    <Newtonsoft.Json.JsonProperty("user_name")>
    Property User_name As String
    <Newtonsoft.Json.JsonProperty("mobile_name")>
    Property Mobile_name As String
    <Newtonsoft.Json.JsonProperty("parent_tid")>
    Property parent_tid As String
    <Newtonsoft.Json.JsonProperty("app_type")>
    Property App_type As String
    <Newtonsoft.Json.JsonProperty("viewed_by_uid")>
    Property Viewed_by_uid As String
    <Newtonsoft.Json.JsonProperty("verified_by_tid")>
    Property Verified_by_tid As String
    <Newtonsoft.Json.JsonProperty("event_name")>
    Property Event_name As String
    <Newtonsoft.Json.JsonProperty("event_by")>
    Property Event_by As String
    <Newtonsoft.Json.JsonProperty("la_applied_by")>
    Property La_applied_by As String
    <Newtonsoft.Json.JsonProperty("la_event_type")>
    Property La_event_type As String
    ''' <summary>
    ''' Held as one string. If the JSON sends an array or object here, deserializing into this
    ''' String property fails rather than flattening it.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("la_culprit_mobiles")>
    Property La_culprit_mobiles As String
    <Newtonsoft.Json.JsonProperty("la_executed")>
    Property La_executed As String
    <Newtonsoft.Json.JsonProperty("triggered_by_str")>
    Property Triggered_by_str As String
    <Newtonsoft.Json.JsonProperty("la_applied_at")>
    Property La_applied_at As String
    <Newtonsoft.Json.JsonProperty("has_actions")>
    Property Has_actions As String
    <Newtonsoft.Json.JsonProperty("action_type")>
    Property Action_type As String
    <Newtonsoft.Json.JsonProperty("action_by")>
    Property Action_by As String
    ''' <summary>
    ''' When serialized, every property is written back under its attribute key. A Nothing value is
    ''' emitted as null under default settings.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("action_at")>
    Property Action_at As String
End Class
