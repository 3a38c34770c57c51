Imports System.IO
Imports HomeSeer.PluginSdk.Devices.Controls
Imports Newtonsoft.Json.Linq
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The cloud accounts reached through a helper program the plugin starts: EcoNet (EcoNet.exe, the
''' stand-in of stubs/EcoNet), Carrier, Hubspace and Omnilogic (the Python bridges of
''' stubs/CloudBridges, run with Debian's python3), each set up through the Cloud page's postbacks
''' and answering on the plugin's internal broker.
''' </summary>
<Collection("Plugin")>
Public Class HelperProgramTests
    Implements IDisposable

    ''' <summary>
    ''' The interpreter path the bridges are run with. It is posted into each bridge's page field.
    ''' </summary>
    Private Const Python As String = "/usr/bin/python3"
    Private ReadOnly F As PluginFixture
    ''' <summary>
    ''' Each test adds the disconnect postback for its account before connecting. Dispose can then
    ''' undo it even after a failed assertion.
    ''' </summary>
    Private ReadOnly lStop As New List(Of String)
    ''' <summary>
    ''' The plugin's bin folder, where helper programs and bridge scripts are installed for it to
    ''' find.
    ''' </summary>
    Private ReadOnly sBin As String
    ''' <summary>
    ''' The Cloud page id is read on the first Post. xUnit makes a new instance for each test, so
    ''' each test reads it once.
    ''' </summary>
    Private sPageId As String
    ''' <summary>
    ''' Shared, so the count goes on across instances and each StartCarrier call gets a different
    ''' temperature.
    ''' </summary>
    Private Shared iCarrierStarts As Integer

    Public Sub New(fixture As PluginFixture)
        F = fixture
        sBin = Path.Combine(F.AppPath, "bin", PluginFixture.PluginName)
        Directory.CreateDirectory(sBin)
    End Sub

    ''' <summary>The accounts a test set up are disconnected on the page, and their threads have ended.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A test that set up no account has nothing to disconnect.
        If lStop.Count = 0 Then Return
        Post(lStop.ToArray)
        ' The result is not asserted. Dispose waits up to 30 s for all three thread flags to clear
        ' and then goes on.
        PluginFixture.WaitFor(Function() Not (MqttAppModule.gCarrierThreadActive OrElse MqttAppModule.gHubspaceThreadActive OrElse MqttAppModule.gOmnilogicThreadActive), 30000)
    End Sub

    ''' <summary>Posts "name=value" fields as the Cloud view does.</summary>
    Private Sub Post(ParamArray asFields() As String)
        If sPageId Is Nothing Then
            Dim sPage As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Cloud", ""}))
            ' The id comes from the hidden input of the rendered Cloud page. Each field is posted
            ' as that id followed by "name=value".
            sPageId = System.Text.RegularExpressions.Regex.Match(sPage, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        End If
        For Each s As String In asFields
            ' One postback per field, in the given order. Callers put the connect field last,
            ' after the account fields it uses.
            F.Plugin.PostBackProc("Cloud.html", sPageId & s, "", 0)
        Next
    End Sub

    Private Shared Function Payload(sSource As String) As String
        Dim o As MqttReport = Nothing
        ' Only a topic already tied to a device (Ref > 0) counts. Until then the result is
        ' Nothing, which never equals an expected string, so WaitFor keeps polling.
        If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) AndAlso o.Ref > 0 Then Return o.Payload
        Return Nothing
    End Function

    Private Sub Control(sSource As String, dValue As Double)
        ' Sends the control value to the topic's device as the host would. The topic must already
        ' be in the dictionary, or the lookup throws.
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(MqttAppModule.MQTTReceiveDictionary(sSource).Ref) With {.ControlValue = dValue}})
    End Sub

    ''' <summary>A file of stubs/CloudBridges: a bridge script or its sample account.</summary>
    Private Shared Function Bridge(sFile As String) As String
        ' Climbs five folders up from the test output folder to the repository's
        ' stubs/CloudBridges.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/CloudBridges", sFile))
    End Function

    Private Shared Function Account(sFile As String) As JObject
        Return JObject.Parse(File.ReadAllText(sFile))
    End Function

    ''' <summary>
    ''' The heater starts at set point 118, inside its limits of 100 to 135.
    ''' </summary>
    Private Const EcoNetAccount As String = "{""account_id"":""acc-42"",""equipment"":[{""WaterHeater"":{""device_name"":""Basement"",""serial_number"":""SN-42""," &
        """SETPOINT"":{""value"":118,""constraints"":{""lowerLimit"":100,""upperLimit"":135}},""ENABLED"":{""value"":1},""RUNNING"":""Running""}}]}"
    Private Const EcoNetSetpoint As String = "EcoNet/Location:equipment:00:WaterHeater:SETPOINT:value"

    <Fact>
    Public Sub EcoNetHeaterAppearsAndTakesItsSetpoint()
        ' EcoNet.exe is installed where the plugin starts it, with its account beside it.
        For Each sFile As String In {"EcoNet.exe", "MQTTnet.dll", "Newtonsoft.Json.dll"}
            ' Copies overwrite, so a file left from an earlier run does not stop the install.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile), Path.Combine(sBin, sFile), True)
        Next
        Dim sAccount As String = Path.Combine(sBin, "EcoNet.json")
        File.WriteAllText(sAccount, EcoNetAccount)
        ' The disconnect is queued before connecting. The account fields are posted first and W=0,
        ' the connect, comes last.
        lStop.Add("W=1")
        Post("U=heater@example.org", "V=pw-e", "W=0")
        Assert.True(PluginFixture.WaitFor(Function() Payload(EcoNetSetpoint) = "118", 30000), "no set point")
        ' The list runs over the heater's own limits.
        Assert.Equal(36, MqttAppModule.MQTTReceiveDictionary(EcoNetSetpoint).VgpMax)
        Control(EcoNetSetpoint, 130)
        Assert.True(PluginFixture.WaitFor(Function() Payload(EcoNetSetpoint) = "130"))
        ' The new set point is read back from the account file, which shows the command reached
        ' the helper.
        Assert.Equal(130, CInt(Account(sAccount)("equipment")(0)("WaterHeater")("SETPOINT")("value")))
    End Sub

    ''' <summary>
    ''' The Carrier bridge installed in the plugin's bin folder, from where the plugin copies it to a
    ''' new scripts folder; the account holds two thermostats, Hall first and Attic last, whose second
    ''' zone, the Loft, knows only two activities.
    ''' </summary>
    Private Function StartCarrier() As String
        ' A fresh folder with a random name on each call, so starts do not share files.
        Dim sScripts As String = Path.Combine(F.AppPath, "scripts-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sScripts)
        File.Copy(Bridge("CarrierRequest.py"), Path.Combine(sBin, "CarrierRequest.py"), True)
        Dim oAccount As JObject = Account(Bridge("CarrierRequest.json"))
        oAccount("user") = "hvac@example.org"
        oAccount("password") = "pw-c"
        ' Attic is cloned from the first device, so it has Hall's structure before its name, mode
        ' and first zone are changed.
        Dim oAttic As JObject = oAccount("devices")(0).DeepClone
        oAttic("name") = "Attic"
        oAttic("config")("mode") = "cool"
        oAttic("config")("zones")(0)("name") = "Bedroom"
        oAttic("status")("zones")(0)("name") = "Bedroom"
        Dim oLoft As JObject = oAttic("config")("zones")(0).DeepClone
        oLoft("api_id") = "2"
        oLoft("name") = "Loft"
        ' Loft keeps only the activities whose api_id is "home" or "manual".
        oLoft("activities") = New JArray(oLoft("activities").Where(Function(o) {"home", "manual"}.Contains(CStr(o("api_id")))))
        CType(oAttic("config")("zones"), JArray).Add(oLoft)
        Dim oLoftStatus As JObject = oAttic("status")("zones")(0).DeepClone
        oLoftStatus("id") = "2"
        oLoftStatus("name") = "Loft"
        CType(oAttic("status")("zones"), JArray).Add(oLoftStatus)
        ' Each start reports its own temperature, so its first report can be told from an earlier one.
        iCarrierStarts += 1
        ' For example, the third start in a run reports 63 for the Bedroom.
        oAttic("status")("zones")(0)("temperature") = 60 + iCarrierStarts
        CType(oAccount("devices"), JArray).Add(oAttic)
        Dim sAccount As String = Path.Combine(sScripts, "CarrierRequest.json")
        File.WriteAllText(sAccount, oAccount.ToString)
        lStop.Add("i3=1")
        Post("i0=hvac@example.org", "i1=pw-c", "i2=10", "i4=" & Python, "i5=" & Path.Combine(sScripts, "CarrierRequest.py"), "i3=0")
        ' The wait is for this start's own temperature, so a report left from an earlier start is
        ' not taken for this one.
        Assert.True(PluginFixture.WaitFor(Function() Payload("Carrier/Attic:Bedroom:temperature") = (60 + iCarrierStarts).ToString, 40000), "no thermostats")
        Return sAccount
    End Function

    <Fact>
    Public Sub CarrierThermostatsAppearAndTheFirstTakesItsSetPoint()
        Dim sAccount As String = StartCarrier()
        Assert.Equal("heat", Payload("Carrier/Hall:mode"))
        ' A command on the first thermostat uses its own zones, mode and limits (heat: cool goes to limit_max).
        Control("Carrier/Hall:Living_Room:heat_set_point", 66)
        Dim oZone As JToken = Nothing
        Assert.True(PluginFixture.WaitFor(Function()
                                              oZone = Account(sAccount)("devices")(0)("config")("zones")(0)
                                              Return CDbl(oZone("current_activity")("heat_set_point")) = 66
                                          End Function), "the set point did not reach the Hall")
        ' oZone is the zone read by the last successful poll above.
        Assert.Equal(90.0, CDbl(oZone("current_activity")("cool_set_point")))
        Assert.True(PluginFixture.WaitFor(Function() Payload("Carrier/Hall:Living_Room:heat_set_point") = "66", 20000))
    End Sub

    <Fact>
    Public Sub CarrierZoneListsItsOwnActivities()
        StartCarrier()
        ' Loft's list must be exactly these two activities, in this order.
        Assert.Equal({"home", "manual"}, MqttAppModule.MQTTReceiveDictionary("Carrier/Attic:Loft:current_activity").GetVGP.Values.Select(Function(o) o.HSControl))
    End Sub

    <Fact>
    Public Sub CarrierHoldUntilListsEveryHourAndHoldsToIt()
        Dim sAccount As String = StartCarrier()
        Dim sHoldUntil As String = "Carrier/Hall:Living_Room:hold_until"
        Dim asTimes = MqttAppModule.MQTTReceiveDictionary(sHoldUntil).GetVGP.Values.Select(Function(o) o.HSControl).ToList
        ' The count equals the distinct count, so no time appears twice in the list.
        Assert.Equal(asTimes.Count, asTimes.Distinct.Count)
        ' The control value is the list index of "08:00", not the time itself.
        Control(sHoldUntil, asTimes.IndexOf("08:00"))
        Assert.True(PluginFixture.WaitFor(Function() CStr(Account(sAccount)("devices")(0)("config")("zones")(0)("hold_until")) = "08:00"), "no hold until 08:00")
        Assert.True(PluginFixture.WaitFor(Function() Payload(sHoldUntil) = "08:00", 20000))
    End Sub

    <Fact>
    Public Sub HubspaceLightAppearsAndSwitchesOff()
        Dim sScripts As String = Path.Combine(F.AppPath, "scripts-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sScripts)
        ' This bridge goes straight into the new scripts folder, not into bin. That folder is
        ' fresh, so no overwrite is needed.
        File.Copy(Bridge("HubspaceRequest.py"), Path.Combine(sScripts, "HubspaceRequest.py"))
        Dim oAccount As JObject = Account(Bridge("HubspaceRequest.json"))
        oAccount("user") = "lights@example.org"
        oAccount("password") = "pw-h"
        Dim sAccount As String = Path.Combine(sScripts, "HubspaceRequest.json")
        File.WriteAllText(sAccount, oAccount.ToString)
        Dim sPower As String = "Hubspace/Porch:Porch_power_1_a1f0c0de0001"
        lStop.Add("N5=1")
        ' User, password, interpreter, script and the 10 go first. N5=0, the connect, goes last.
        Post("N0=lights@example.org", "N1=pw-h", "N2=" & Python, "N3=" & Path.Combine(sScripts, "HubspaceRequest.py"), "N4=10", "N5=0")
        Assert.True(PluginFixture.WaitFor(Function() Payload(sPower) = "1" AndAlso Payload("Hubspace/Porch:Porch_brightness_2_a1f0c0de0001") = "50", 40000), "no light")
        Control(sPower, 0)
        ' The switch state is the first attribute of the first attribute set in the account file.
        Assert.True(PluginFixture.WaitFor(Function() CStr(Account(sAccount)("attributes")(0)("attributes")(0)("value")) = "0"), "the light was not switched off")
        Assert.True(PluginFixture.WaitFor(Function() Payload(sPower) = "0", 20000))
    End Sub

    <Fact>
    Public Sub OmnilogicPoolAppearsAndTakesTheHeaterSetPoint()
        Dim sScripts As String = Path.Combine(F.AppPath, "scripts-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sScripts)
        File.Copy(Bridge("OmnilogicRequest.py"), Path.Combine(sBin, "OmnilogicRequest.py"), True)
        Dim oAccount As JObject = Account(Bridge("OmnilogicRequest.json"))
        oAccount("user") = "pool@example.org"
        oAccount("password") = "pw-o"
        Dim sAccount As String = Path.Combine(sScripts, "OmnilogicRequest.json")
        File.WriteAllText(sAccount, oAccount.ToString)
        Dim sSetPoint As String = "Omnilogic/Back_Yard/Pool:HeaterTemperature-Gas Heater"
        lStop.Add("j3=1")
        Post("j0=pool@example.org", "j1=pw-o", "j2=10", "j4=" & Python, "j5=" & Path.Combine(sScripts, "OmnilogicRequest.py"), "j3=0")
        ' 84 and 7.4 are the sample account's heater set point and pH.
        Assert.True(PluginFixture.WaitFor(Function() Payload(sSetPoint) = "84" AndAlso Payload("Omnilogic/Back_Yard/Pool:ph") = "7.4", 40000), "no pool")
        Control(sSetPoint, 90)
        ' The set point is read back from the account file, which shows the command reached the
        ' bridge.
        Assert.True(PluginFixture.WaitFor(Function() CStr(Account(sAccount)("devices")(0)("BOWS")(0)("Heaters")(0)("Operation")("VirtualHeater")("Current-Set-Point")) = "90"), "the set point did not reach the pool")
        ' Telemetry is asked for again 20 s after a command.
        Assert.True(PluginFixture.WaitFor(Function() Payload(sSetPoint) = "90", 40000))
    End Sub

End Class
