' Stand-in for the NuHeat floor thermostat cloud (www.mynuheat.com/api), which can't be had here: one account with two thermostats.
Imports Newtonsoft.Json.Linq

''' <summary>
''' POST /api/authenticate/user (form Email, Password) gives a SessionId; GET and POST
''' /api/thermostat?sessionid=&amp;serialnumber= read and change one thermostat (temperatures in
''' hundredths of a degree Celsius; ScheduleMode 1 run, 2 temporary hold, 3 hold). A POST answers
''' with the changed thermostat. An unknown session is answered 401.
''' </summary>
Public Class NuHeatCloud
    Inherits CloudAccount

    Public Const BATH As String = "1234567"
    Public Const KITCHEN As String = "7654321"
    Public ReadOnly Property Email As String
    Public ReadOnly Property Password As String
    Private ReadOnly lSessions As New List(Of String)
    Private ReadOnly dThermostats As New Dictionary(Of String, JObject)

    Public Sub New(iPort As Integer, sEmail As String, sPassword As String)
        MyBase.New(iPort)
        Email = sEmail
        Password = sPassword
        dThermostats(BATH) = New JObject From {{"SerialNumber", BATH}, {"Room", "Bathroom"}, {"GroupName", "Home"}, {"Temperature", 2150}, {"SetPointTemp", 2400},
            {"ScheduleMode", 1}, {"Heating", True}, {"Online", True}, {"GroupAwayMode", False}, {"HoldSetPointDateTime", Nothing}}
        dThermostats(KITCHEN) = New JObject From {{"SerialNumber", KITCHEN}, {"Room", "Kitchen"}, {"GroupName", "Home"}, {"Temperature", 1980}, {"SetPointTemp", 1900},
            {"ScheduleMode", 1}, {"Heating", False}, {"Online", True}, {"GroupAwayMode", False}, {"HoldSetPointDateTime", Nothing}}
    End Sub

    Public Function Thermostat(sSerial As String) As JObject
        SyncLock dThermostats
            Return CType(dThermostats(sSerial).DeepClone, JObject)
        End SyncLock
    End Function

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If o.Method = "POST" AndAlso o.Path = "/api/authenticate/user" Then
            Dim oForm = o.Form()
            If oForm("Email") <> Email OrElse oForm("Password") <> Password Then Return New CloudReply(401, "{""ErrorCode"":1,""Message"":""Invalid email or password""}")
            Dim sSession As String = NewId().ToUpper
            SyncLock lSessions
                lSessions.Add(sSession)
            End SyncLock
            Return New CloudReply(New JObject From {{"SessionId", sSession}, {"UserId", 4321}, {"Email", Email}})
        End If
        If o.Path <> "/api/thermostat" Then Return Nothing
        SyncLock lSessions
            If Not lSessions.Contains(o.Query("sessionid")) Then Return New CloudReply(401, "{""ErrorCode"":2,""Message"":""Session expired""}")
        End SyncLock
        SyncLock dThermostats
            Dim oThermostat As JObject = Nothing
            If Not dThermostats.TryGetValue(o.Query("serialnumber") & "", oThermostat) Then Return New CloudReply(404, "{""ErrorCode"":3,""Message"":""Thermostat not found""}")
            If o.Method = "GET" Then Return New CloudReply(oThermostat)
            If o.Method <> "POST" Then Return Nothing
            Dim oChange As JObject = TryCast(o.Json(), JObject)
            If oChange Is Nothing Then Return New CloudReply(400, "{""ErrorCode"":4,""Message"":""Invalid request""}")
            For Each p As JProperty In oChange.Properties
                Select Case p.Name
                    Case "SetPointTemp"
                        oThermostat("SetPointTemp") = Math.Max(500, Math.Min(4000, CInt(p.Value)))
                    Case "ScheduleMode"
                        oThermostat("ScheduleMode") = CInt(p.Value)
                    Case "HoldSetPointDateTime"
                        oThermostat("HoldSetPointDateTime") = p.Value
                    Case "GroupAwayMode"
                        oThermostat("GroupAwayMode") = CBool(p.Value)
                End Select
            Next
            ' Heating is recomputed only here, by comparing the setpoint with a Temperature that
            ' nothing in this stub ever changes. Kitchen holds 1980, so a POST of SetPointTemp
            ' 2100 turns Heating on and leaves it on. A real thermostat measures its floor, so its
            ' temperature, and with it the heating, change over time.
            oThermostat("Heating") = CInt(oThermostat("SetPointTemp")) > CInt(oThermostat("Temperature"))
            Return New CloudReply(oThermostat)
        End SyncLock
    End Function

End Class
