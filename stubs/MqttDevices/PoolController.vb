' Stand-in for nodejs-poolController driving a Pentair IntelliTouch: its state topics under pool/state/
' and the command topics it takes.
Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>
''' An IntelliTouch pool as nodejs-poolController publishes it: circuits 1-9
''' (pool/state/circuits/&lt;id&gt;/&lt;name&gt;), features 11-18 and 20, air and body temperatures with
''' set points and heat modes, the IntelliChlor (intellichlor--40), the chemistry controller's pH and
''' ORP, the pump and the IntelliBrite light group 192. It takes {"id","isOn"} on
''' pool/state/circuits/setState and pool/state/features/setState, {"id","heatMode"} and
''' {"id","setPoint"} on pool/state/body/heatMode and setPoint, the chemistry object on
''' pool/state/chemController, pool/superChlor settings on pool/state/chlorinator and {"id","theme"}
''' on pool/state/circuit/setTheme, and publishes what changed.
''' </summary>
Public Class PoolController
    Inherits MqttDevice

    Public Class Circuit
        Public Id As Integer
        Public Name As String
        Public IsOn As Boolean
    End Class

    Private Shared ReadOnly ci As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly HeatModes As String() = {"Off", "Heater", "Solar Pref", "Solar"}
    Private Shared ReadOnly Themes As New Dictionary(Of Integer, String) From {
        {0, "off"}, {1, "on"}, {128, "colorsync"}, {144, "colorswim"}, {160, "colorset"}, {177, "party"}, {178, "romance"}, {179, "caribbean"},
        {180, "american"}, {181, "sunset"}, {182, "royal"}, {193, "blue"}, {194, "green"}, {195, "red"}, {196, "white"}, {197, "magenta"}}

    Public ReadOnly Circuits As New List(Of Circuit)
    Public ReadOnly Features As New List(Of Circuit)
    Public AirTemp As Integer = 72
    Public ReadOnly BodyTemp As Integer() = {0, 80, 96}
    Public ReadOnly SetPoint As Integer() = {0, 82, 100}
    Public ReadOnly HeatMode As Integer() = {0, 0, 1}
    Public PoolSetpoint As Integer = 50
    Public SpaSetpoint As Integer = 10
    Public SaltLevel As Integer = 3300
    Public SuperChlor As Boolean
    Public SuperChlorHours As Integer = 0
    Public PhLevel As Double = 7.4
    Public PhSetpoint As Double = 7.5
    Public OrpLevel As Integer = 680
    Public OrpSetpoint As Integer = 700
    Public Theme As Integer = 196

    Public Sub New(sBroker As String, iBrokerPort As Integer)
        MyBase.New(sBroker, iBrokerPort, "nodejs-poolController", "", "")
        Dim aNames As String() = {"spa", "aux1", "aux2", "aux3", "aux4", "pool", "aux5", "aux6", "aux7"}
        For i As Integer = 1 To 9
            Circuits.Add(New Circuit With {.Id = i, .Name = aNames(i - 1), .IsOn = (i = 6)})
        Next
        For i As Integer = 11 To 18
            Features.Add(New Circuit With {.Id = i, .Name = "feature" & (i - 10)})
        Next
        Features.Add(New Circuit With {.Id = 20, .Name = "auxextra"})
        Subscribe("pool/state/circuits/setState", "pool/state/features/setState", "pool/state/body/heatMode", "pool/state/body/setPoint",
                  "pool/state/chemController", "pool/state/chlorinator", "pool/state/circuit/setTheme")
        For Each c As Circuit In Features
            PublishCircuit("features", c)
        Next
        For Each c As Circuit In Circuits
            PublishCircuit("circuits", c)
        Next
        Publish("pool/state/temps/air", "{""temp"":" & AirTemp & "}")
        PublishBody(1)
        PublishBody(2)
        PublishChlorinator()
        PublishChemistry()
        ' The pump's watts and rpm are fixed numbers, published only once here, while
        ' nodejs-poolController reports them again as the pump's readings change.
        Publish("pool/state/pumps/1/intelliflovs/watts", "{""watts"":850}")
        Publish("pool/state/pumps/1/intelliflovs/rpm", "{""rpm"":2400}")
        PublishTheme()
    End Sub

    Private Sub PublishCircuit(sKind As String, c As Circuit)
        Publish("pool/state/" & sKind & "/" & c.Id & "/" & c.Name, "{""id"":" & c.Id & ",""isOn"":""" & If(c.IsOn, "on", "off") & """,""name"":""" & c.Name & """}")
    End Sub

    Private Sub PublishBody(iBody As Integer)
        Dim sBody As String = "pool/state/temps/bodies/" & iBody & "/" & If(iBody = 1, "pool", "spa") & "/"
        Publish(sBody & "temp", "{""temp"":" & BodyTemp(iBody) & "}")
        Publish(sBody & "setPoint", "{""setPoint"":" & SetPoint(iBody) & "}")
        Publish(sBody & "heatMode", "{""heatMode"":{""val"":" & HeatMode(iBody) & ",""name"":""" & HeatModes(HeatMode(iBody)).ToLower.Replace(" ", "") & """,""desc"":""" & HeatModes(HeatMode(iBody)) & """}}")
        ' Heat status is worked out here from the heat mode and the fixed body temperatures, so
        ' with the pool at 80 under a set point of 82 and any mode above Off it reads heater. The
        ' real controller instead reports what the equipment says.
        Dim bHeating As Boolean = HeatMode(iBody) > 0 AndAlso BodyTemp(iBody) < SetPoint(iBody)
        Publish(sBody & "heatStatus", "{""heatStatus"":{""val"":" & If(bHeating, 1, 0) & ",""name"":""" & If(bHeating, "heater", "off") & """,""desc"":""" & If(bHeating, "Heater", "Off") & """}}")
    End Sub

    Private Sub PublishChlorinator()
        Dim sBase As String = "pool/state/chlorinators/1/intellichlor--40/"
        Publish(sBase & "poolSetpoint", "{""poolSetpoint"":" & PoolSetpoint & "}")
        Publish(sBase & "spaSetpoint", "{""spaSetpoint"":" & SpaSetpoint & "}")
        Publish(sBase & "currentOutput", "{""currentOutput"":" & If(SuperChlor, 100, PoolSetpoint) & "}")
        Publish(sBase & "saltLevel", "{""saltLevel"":" & SaltLevel & "}")
        Publish(sBase & "superChlor", "{""superChlor"":""" & If(SuperChlor, "on", "off") & """}")
        Publish(sBase & "superChlorHours", "{""superChlorHours"":" & SuperChlorHours & "}")
    End Sub

    Private Sub PublishChemistry()
        Dim sBase As String = "pool/state/chemControllers/1/chemcontroller1/alarms/"
        Publish(sBase & "ph", "{""level"":" & PhLevel.ToString("0.0", ci) & ",""setpoint"":" & PhSetpoint.ToString("0.0", ci) & "}")
        Publish(sBase & "orp", "{""level"":" & OrpLevel & ",""setpoint"":" & OrpSetpoint & "}")
    End Sub

    Private Sub PublishTheme()
        Dim sName As String = If(Themes.ContainsKey(Theme), Themes(Theme), "unknown")
        Publish("pool/state/lightgroups/192/intellibrite/lightingTheme", "{""friendlyName"":""IntelliBrite"",""id"":192,""lightingTheme"":{""val"":" & Theme & ",""name"":""" & sName & """,""desc"":""" & sName & """},""name"":""intellibrite""}")
    End Sub

    Private Shared Function Number(o As JToken) As Double
        Return Double.Parse(CStr(o).Trim(""""c), ci)
    End Function

    ''' <summary>
    ''' A command takes effect here at once and is published straight back, without the panel in
    ''' between. nodejs-poolController sends it to the IntelliTouch and publishes the state the
    ''' panel then reports.
    ''' </summary>
    Protected Overrides Function OnMessage(sTopic As String, sPayload As String) As Boolean
        If Not sPayload.StartsWith("{") Then Return False
        Dim o As JObject = JObject.Parse(sPayload)
        Dim iId As Integer = If(o("id") Is Nothing, 0, CInt(o("id")))
        Select Case sTopic
            Case "pool/state/circuits/setState", "pool/state/features/setState"
                Dim bFeature As Boolean = sTopic.Contains("features")
                Dim c As Circuit = If(bFeature, Features, Circuits).Find(Function(x) x.Id = iId)
                If c Is Nothing OrElse o("isOn") Is Nothing Then Return False
                c.IsOn = OnOff(CStr(o("isOn")), c.IsOn)
                PublishCircuit(If(bFeature, "features", "circuits"), c)
            Case "pool/state/body/heatMode"
                If iId < 1 OrElse iId > 2 OrElse o("heatMode") Is Nothing Then Return False
                HeatMode(iId) = Math.Max(0, Math.Min(3, CInt(Number(o("heatMode")))))
                PublishBody(iId)
            Case "pool/state/body/setPoint"
                If iId < 1 OrElse iId > 2 OrElse o("setPoint") Is Nothing Then Return False
                SetPoint(iId) = CInt(Number(o("setPoint")))
                PublishBody(iId)
            Case "pool/state/chemController"
                If o("ph") IsNot Nothing AndAlso o("ph")("setpoint") IsNot Nothing Then PhSetpoint = Number(o("ph")("setpoint"))
                If o("orp") IsNot Nothing AndAlso o("orp")("setpoint") IsNot Nothing Then OrpSetpoint = CInt(Number(o("orp")("setpoint")))
                PublishChemistry()
            Case "pool/state/chlorinator"
                If o("poolSetpoint") IsNot Nothing Then PoolSetpoint = CInt(Number(o("poolSetpoint")))
                If o("spaSetpoint") IsNot Nothing Then SpaSetpoint = CInt(Number(o("spaSetpoint")))
                If o("superChlorHours") IsNot Nothing Then SuperChlorHours = CInt(Number(o("superChlorHours")))
                If o("superChlorinate") IsNot Nothing Then SuperChlor = OnOff(CStr(o("superChlorinate")), SuperChlor)
                PublishChlorinator()
            Case "pool/state/circuit/setTheme"
                If o("theme") Is Nothing Then Return False
                Theme = CInt(Number(o("theme")))
                PublishTheme()
            Case Else
                Return False
        End Select
        Return True
    End Function

    Public Overrides Function State() As String
        Return "{""circuits"":{" & String.Join(",", Circuits.Select(Function(c) """" & c.Id & """:""" & If(c.IsOn, "on", "off") & """")) & "},""features"":{" &
            String.Join(",", Features.Select(Function(c) """" & c.Id & """:""" & If(c.IsOn, "on", "off") & """")) & "},""setPoint"":[" & SetPoint(1) & "," & SetPoint(2) &
            "],""heatMode"":[" & HeatMode(1) & "," & HeatMode(2) & "],""poolSetpoint"":" & PoolSetpoint & ",""spaSetpoint"":" & SpaSetpoint & ",""superChlor"":" & Lower(SuperChlor) &
            ",""superChlorHours"":" & SuperChlorHours & ",""phSetpoint"":" & PhSetpoint.ToString("0.0", ci) & ",""orpSetpoint"":" & OrpSetpoint & ",""theme"":" & Theme & "}"
    End Function

End Class
