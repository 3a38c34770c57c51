''' <summary>
''' Plain classes that Newtonsoft.Json fills from reply bodies. Each property's JsonProperty
''' attribute binds it to a snake_case JSON key, so the VB names can differ from the wire names.
''' AbodeLogin is the root of the login reply and nests AbodeLoginUser, AbodeLoginPanel and
''' AbodeLoginPermissions, which the deserializer builds as it reaches those keys; AbodeToken and
''' AbodeAreasModes0 stand alone. Keys absent from the JSON leave their properties at Nothing or 0,
''' and keys with no matching property are ignored under default settings.
''' </summary>
Class AbodeAreasModes0
#Region "--------------------------------------------------- AreasModes0 ------------------------------------------"

    <Newtonsoft.Json.JsonProperty("area")>
    Public Property Area As String

    <Newtonsoft.Json.JsonProperty("mode")>
    Public Property Mode As String

    <Newtonsoft.Json.JsonProperty("read_only")>
    Public Property Read_only As String

    <Newtonsoft.Json.JsonProperty("is_set")>
    Public Property Is_set As String

    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String

    ''' <summary>
    ''' Color, Icon_id, the entry fields, Exit and Icon_path are typed Object, so a null, number,
    ''' string or nested value all load without error; a nested object arrives as a Newtonsoft
    ''' JObject, and callers must check the runtime type before use.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("color")>
    Public Property Color As Object

    <Newtonsoft.Json.JsonProperty("icon_id")>
    Public Property Icon_id As Object

    <Newtonsoft.Json.JsonProperty("entry1")>
    Public Property Entry1 As Object

    <Newtonsoft.Json.JsonProperty("entry2")>
    Public Property Entry2 As Object

    ''' <summary>
    ''' Exit is a VB keyword, so the brackets let it serve as a property name while the attribute
    ''' keeps the JSON key as plain "exit".
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("exit")>
    Public Property [Exit] As Object

    <Newtonsoft.Json.JsonProperty("icon_path")>
    Public Property Icon_path As Object

#End Region

End Class

Class AbodeToken
#Region "--------------------------------------------------- Token ------------------------------------------"

    <Newtonsoft.Json.JsonProperty("token_type")>
    Public Property Token_type As String

    <Newtonsoft.Json.JsonProperty("access_token")>
    Public Property Access_token As String

    ''' <summary>
    ''' Being an Integer, a missing expires_in leaves 0, while an explicit JSON null cannot be
    ''' stored and makes deserialization throw; the two String fields simply stay Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("expires_in")>
    Public Property Expires_in As Integer

#End Region

End Class

''' <summary>
''' Root of the login reply; User, Panel and Permissions are filled recursively into their own
''' mapped classes, while Integrations keeps whatever JSON shape arrives.
''' </summary>
Class AbodeLogin
#Region "--------------------------------------------------- Login reply ------------------------------------------"
    <Newtonsoft.Json.JsonProperty("token")>
    Public Property Token As String

    ''' <summary>
    ''' Declared as String, so no date conversion happens here; code comparing it with the current
    ''' time must parse it first.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("expired_at")>
    Public Property Expired_at As String

    <Newtonsoft.Json.JsonProperty("initiate_screen")>
    Public Property Initiate_screen As String

    <Newtonsoft.Json.JsonProperty("user")>
    Public Property User As AbodeLoginUser

    <Newtonsoft.Json.JsonProperty("panel")>
    Public Property Panel As AbodeLoginPanel

    <Newtonsoft.Json.JsonProperty("permissions")>
    Public Property Permissions As AbodeLoginPermissions

    <Newtonsoft.Json.JsonProperty("integrations")>
    Public Property Integrations As Object

#End Region

End Class

''' <summary>
''' Fields that look boolean or numeric, such as verified, plan_active, mfa_enabled and longitude,
''' are all declared String, so a JSON number or boolean there is stored as text and must be
''' converted before tests or arithmetic; a nested object under one of them would make
''' deserialization fail.
''' </summary>
Class AbodeLoginUser
#Region "--------------------------------------------------- Login USER ------------------------------------------"
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property Id As String

    <Newtonsoft.Json.JsonProperty("email")>
    Public Property Email As String

    <Newtonsoft.Json.JsonProperty("first_name")>
    Public Property First_name As String

    <Newtonsoft.Json.JsonProperty("last_name")>
    Public Property Last_name As String

    <Newtonsoft.Json.JsonProperty("phone")>
    Public Property Phone As String

    <Newtonsoft.Json.JsonProperty("profile_pic")>
    Public Property Profile_pic As String

    <Newtonsoft.Json.JsonProperty("address")>
    Public Property Address As String

    <Newtonsoft.Json.JsonProperty("city")>
    Public Property City As String

    <Newtonsoft.Json.JsonProperty("state")>
    Public Property State As String

    <Newtonsoft.Json.JsonProperty("zip")>
    Public Property Zip As String

    <Newtonsoft.Json.JsonProperty("country")>
    Public Property Country As String

    <Newtonsoft.Json.JsonProperty("longitude")>
    Public Property Longitude As String

    <Newtonsoft.Json.JsonProperty("latitude")>
    Public Property Latitude As String

    <Newtonsoft.Json.JsonProperty("timezone")>
    Public Property Timezone As String

    <Newtonsoft.Json.JsonProperty("verified")>
    Public Property Verified As String

    <Newtonsoft.Json.JsonProperty("temp_scale")>
    Public Property Temp_scale As String

    <Newtonsoft.Json.JsonProperty("order_source")>
    Public Property Order_source As Object

    <Newtonsoft.Json.JsonProperty("plan")>
    Public Property Plan As String

    <Newtonsoft.Json.JsonProperty("plan_id")>
    Public Property Plan_id As String

    <Newtonsoft.Json.JsonProperty("preselect_plan_type")>
    Public Property Preselect_plan_type As String

    <Newtonsoft.Json.JsonProperty("trial_period_start")>
    Public Property Trial_period_start As String

    <Newtonsoft.Json.JsonProperty("trial_period_end")>
    Public Property Trial_period_end As String

    <Newtonsoft.Json.JsonProperty("plan_active")>
    Public Property Plan_active As String

    <Newtonsoft.Json.JsonProperty("cms_code")>
    Public Property Cms_code As String

    <Newtonsoft.Json.JsonProperty("locale_code")>
    Public Property Locale_code As String

    <Newtonsoft.Json.JsonProperty("cms_active")>
    Public Property Cms_active As String

    <Newtonsoft.Json.JsonProperty("cms_started_at")>
    Public Property Cms_started_at As String

    <Newtonsoft.Json.JsonProperty("cms_expiry")>
    Public Property Cms_expiry As String

    <Newtonsoft.Json.JsonProperty("cms_ondemand")>
    Public Property Cms_ondemand As String

    <Newtonsoft.Json.JsonProperty("step")>
    Public Property [Step] As String

    <Newtonsoft.Json.JsonProperty("cms_permit_no")>
    Public Property Cms_permit_no As String

    <Newtonsoft.Json.JsonProperty("opted_plan_id")>
    Public Property Opted_plan_id As String

    <Newtonsoft.Json.JsonProperty("mfa_enabled")>
    Public Property Mfa_enabled As String

    <Newtonsoft.Json.JsonProperty("stripe_account")>
    Public Property Stripe_account As String

    <Newtonsoft.Json.JsonProperty("plan_effective_from")>
    Public Property Plan_effective_from As String

    <Newtonsoft.Json.JsonProperty("agreement")>
    Public Property Agreement As String

    <Newtonsoft.Json.JsonProperty("associate_users")>
    Public Property Associate_users As String

    <Newtonsoft.Json.JsonProperty("owner")>
    Public Property Owner As String

    ''' <summary>
    ''' Unlike the typed Panel and Permissions on AbodeLogin, these are Object, so a copy nested
    ''' inside user stays a raw JSON token.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("panel")>
    Public Property Panel As Object

    <Newtonsoft.Json.JsonProperty("permissions")>
    Public Property Permissions As Object

    ''' <summary>
    ''' The key is capitalized, unlike its siblings; Newtonsoft falls back to a case-insensitive
    ''' match when reading, so an "integrations" key still lands here.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("Integrations")>
    Public Property Integrations As Object
#End Region

End Class
