' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
' Namespace HomeSeer.PluginSdk.Devices: devices, features, their properties, status graphics and the
' factories that prepare new devices and features for the controller.

Imports System.Globalization
Imports System.Web.Script.Serialization
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification

Namespace HomeSeer.PluginSdk.Devices

    ''' <summary>
    ''' The properties of a device or feature that GetPropertyByRef and UpdatePropertyByRef read and
    ''' write. Callers also name some by number: 10 (DeviceType), 34 (AssociatedDevices), 35 (Misc) and
    ''' 45 (StatusString). AssociatedDevRefs reads AssociatedDevices, TypeInfo reads DeviceType, MiscFlags
    ''' reads Misc, DisplayType reads FeatureDisplayType, Label and InterfaceLabel read the status text.
    ''' </summary>
    Public Enum EProperty
        Ref = 0
        Name = 1
        Address = 2
        [Interface] = 3
        Location = 4
        Location2 = 5
        Relationship = 6
        LastChange = 7
        Value = 8
        Status = 9
        DeviceType = 10
        DisplayedStatus = 11
        StatusControls = 12
        StatusGraphics = 13
        Image = 14
        PlugExtraData = 15
        UserNote = 16
        AdditionalStatusData = 17
        FeatureDisplayType = 18
        AssociatedDevRefs = 19
        TypeInfo = 20
        Label = 21
        InterfaceLabel = 22
        InterfaceInstance = 23
        Description = 24
        Device_SubType = 25
        Manufacturer = 26
        Model = 27
        Suffix = 28
        DimSetting = 29
        MinDispValue = 30
        DisplayPriority = 31
        DisplayType = 32
        MiscFlags = 33
        AssociatedDevices = 34
        Misc = 35
        PairControlValue = 36
        TargetValue = 37
        StatusString = 45
    End Enum

    ''' <summary>
    ''' Bits of the Misc property.
    ''' </summary>
    <Flags>
    Public Enum EMiscFlag As UInteger
        NoStatusDisplay = &H1
        AutoVoiceCommand = &H2
        PollForStatus = &H4
        IsLight = &H8
        StatusOnly = &H10
        NoGraphicsDisplay = &H20
        IsDimmable = &H40
        SetDoesNotChangeLastChange = &H100
        ShowValues = &H1000
    End Enum

    ''' <summary>
    ''' How prominently a feature is shown.
    ''' </summary>
    Public Enum EFeatureDisplayType
        Normal = 0
        Important = 1
        Hidden = 2
    End Enum

    ''' <summary>
    ''' A range of values, with the text put before and after a value shown in it.
    ''' </summary>
    <Serializable>
    Public Class ValueRange

        Public Property Min As Double
        Public Property Max As Double
        Public Property Prefix As String = ""
        Public Property Suffix As String = ""
        Public Property DecimalPlaces As Integer

        Public Sub New()
        End Sub

        Public Sub New(min As Double, max As Double)
            Me.Min = min
            Me.Max = max
        End Sub

        ''' <summary>True when the value lies in Min..Max, both included.</summary>
        Public Function IsValueInRange(value As Double) As Boolean
            Return value >= Min AndAlso value <= Max
        End Function

        ''' <summary>The value rounded to DecimalPlaces, between Prefix and Suffix.</summary>
        Public Function GetStringForValue(value As Double) As String
            Return Prefix & Math.Round(value, Math.Max(0, Math.Min(15, DecimalPlaces)), MidpointRounding.AwayFromZero).ToString("F" & Math.Max(0, DecimalPlaces).ToString, CultureInfo.InvariantCulture) & Suffix
        End Function

    End Class

    ''' <summary>
    ''' The image and text a feature shows for one value or, when IsRange, for a range of values.
    ''' </summary>
    <Serializable>
    Public Class StatusGraphic

        Public Property Graphic As String = ""
        Public Property Label As String = ""
        Public Property IsRange As Boolean
        Public Property TargetValue As Double
        Public Property TargetRange As ValueRange = New ValueRange(0, 0)
        Public Property ControlUse As EControlUse = EControlUse.NotSpecified
        ''' <summary>True when the range text holds additional-data tokens (see HsFeature.GetAdditionalDataToken).</summary>
        Public Property HasAdditionalData As Boolean

        Public Sub New()
        End Sub

        ''' <summary>A graphic for the value 0.</summary>
        Public Sub New(imagePath As String)
            Graphic = imagePath
        End Sub

        ''' <summary>A graphic with its label for one value.</summary>
        Public Sub New(imagePath As String, value As Double, label As String)
            Graphic = imagePath
            TargetValue = value
            Me.Label = If(label, "")
        End Sub

        ''' <summary>A graphic for the values min..max.</summary>
        Public Sub New(imagePath As String, min As Double, max As Double)
            Me.New(imagePath, New ValueRange(min, max))
        End Sub

        ''' <summary>A graphic for a range.</summary>
        Public Sub New(imagePath As String, range As ValueRange)
            Graphic = imagePath
            IsRange = True
            TargetRange = If(range, New ValueRange(0, 0))
        End Sub

        ''' <summary>The single value of a graphic that is no range.</summary>
        Public Property Value As Double
            Get
                Return TargetValue
            End Get
            Set(value As Double)
                TargetValue = value
            End Set
        End Property

        Public ReadOnly Property RangeMin As Double
            Get
                Return If(TargetRange Is Nothing, 0, TargetRange.Min)
            End Get
        End Property

        Public ReadOnly Property RangeMax As Double
            Get
                Return If(TargetRange Is Nothing, 0, TargetRange.Max)
            End Get
        End Property

        ''' <summary>The text before a value in the range.</summary>
        Public Property Prefix As String
            Get
                Return If(TargetRange Is Nothing, "", TargetRange.Prefix)
            End Get
            Set(value As String)
                If TargetRange Is Nothing Then TargetRange = New ValueRange(0, 0)
                TargetRange.Prefix = value
            End Set
        End Property

        ''' <summary>The text after a value in the range.</summary>
        Public Property Suffix As String
            Get
                Return If(TargetRange Is Nothing, "", TargetRange.Suffix)
            End Get
            Set(value As String)
                If TargetRange Is Nothing Then TargetRange = New ValueRange(0, 0)
                TargetRange.Suffix = value
            End Set
        End Property

        ''' <summary>True when the value is this graphic's value or lies in its range.</summary>
        Public Function IsValueInRange(value As Double) As Boolean
            If IsRange Then Return TargetRange IsNot Nothing AndAlso TargetRange.IsValueInRange(value)
            Return value = TargetValue
        End Function

        ''' <summary>
        ''' The text shown for the value: the label of a single-value graphic, or the value between the
        ''' range's prefix and suffix (a label set on a range graphic goes in front).
        ''' </summary>
        Public Function GetLabelForValue(value As Double) As String
            If Not IsRange OrElse TargetRange Is Nothing Then Return Label
            Dim sText As String = TargetRange.GetStringForValue(value)
            If Label <> "" Then sText = Label & " " & sText
            Return sText
        End Function

    End Class

    ''' <summary>
    ''' Data a plugin keeps on a device or feature, as named text entries.
    ''' </summary>
    <Serializable>
    Public Class PlugExtraData

        Private ReadOnly _named As New Dictionary(Of String, String)

        Public Sub New()
        End Sub

        ''' <summary>The text stored under the key, or Nothing.</summary>
        Default Public ReadOnly Property Item(key As String) As String
            Get
                Dim sValue As String = Nothing
                If key IsNot Nothing Then _named.TryGetValue(key, sValue)
                Return sValue
            End Get
        End Property

        Public ReadOnly Property NamedCount As Integer
            Get
                Return _named.Count
            End Get
        End Property

        Public ReadOnly Property NamedKeys As List(Of String)
            Get
                Return New List(Of String)(_named.Keys)
            End Get
        End Property

        Public Function ContainsNamed(key As String) As Boolean
            Return key IsNot Nothing AndAlso _named.ContainsKey(key)
        End Function

        ''' <summary>Stores the text under the key; False when the key is already used.</summary>
        Public Function AddNamed(key As String, value As String) As Boolean
            If key Is Nothing OrElse _named.ContainsKey(key) Then Return False
            _named(key) = value
            Return True
        End Function

        ''' <summary>Stores the value under the key as JSON text (text as it is); False when the key is already used.</summary>
        Public Function AddNamed(Of T)(key As String, value As T) As Boolean
            Dim oValue As Object = value
            If TypeOf oValue Is String Then Return AddNamed(key, CStr(oValue))
            Return AddNamed(key, New JavaScriptSerializer().Serialize(oValue))
        End Function

        Public Function RemoveNamed(key As String) As Boolean
            Return key IsNot Nothing AndAlso _named.Remove(key)
        End Function

    End Class

    ''' <summary>
    ''' What devices and features have in common.
    ''' </summary>
    <Serializable>
    Public MustInherit Class AbstractHsDevice

        Public Property Ref As Integer
        Public Property Name As String = ""
        Public Property Address As String = ""
        Public Property [Interface] As String = ""
        Public Property InterfaceInstance As String = ""
        Public Property Location As String = ""
        Public Property Location2 As String = ""
        Public Property Relationship As ERelationship
        ''' <summary>For a device its features; for a feature its device.</summary>
        Public Property AssociatedDevices As New HashSet(Of Integer)
        Public Property LastChange As Date = Now
        Public Property Misc As UInteger
        Public Property TypeInfo As New TypeInfo
        Public Property Value As Double
        Public Property StatusString As String = ""
        Public Property Image As String = ""
        Public Property PlugExtraData As New PlugExtraData
        Public Property UserNote As String = ""
        Public Property Description As String = ""
        Public Property Manufacturer As String = ""
        Public Property Model As String = ""
        Public Property Device_SubType As String = ""

        Public Sub AddMiscFlag(flag As EMiscFlag)
            Misc = Misc Or CUInt(flag)
        End Sub

        Public Sub RemoveMiscFlag(flag As EMiscFlag)
            Misc = Misc And Not CUInt(flag)
        End Sub

        Public Function ContainsMiscFlag(flag As EMiscFlag) As Boolean
            Return (Misc And CUInt(flag)) = CUInt(flag)
        End Function

        ''' <summary>The text shown for the current value.</summary>
        Public Overridable ReadOnly Property DisplayedStatus As String
            Get
                If StatusString <> "" Then Return StatusString
                Return Value.ToString(CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>Same as DisplayedStatus.</summary>
        Public ReadOnly Property Status As String
            Get
                Return DisplayedStatus
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A device: the parent that holds features.
    ''' </summary>
    Public Class HsDevice
        Inherits AbstractHsDevice

        Public Sub New()
            Relationship = ERelationship.Device
            TypeInfo.ApiType = EApiType.Device
        End Sub

        Public Sub New(ref As Integer)
            Me.New()
            Me.Ref = ref
        End Sub

    End Class

    ''' <summary>
    ''' A feature: a child of a device with a value, controls and status graphics.
    ''' </summary>
    <Serializable>
    Public Class HsFeature
        Inherits AbstractHsDevice

        Public Property StatusControls As New StatusControlCollection
        Public Property StatusGraphics As New List(Of StatusGraphic)
        ''' <summary>Texts that replace the additional-data tokens in the status text.</summary>
        Public Property AdditionalStatusData As New List(Of String)
        Public Property FeatureDisplayType As EFeatureDisplayType = EFeatureDisplayType.Normal
        Public Property DisplayPriority As Integer
        Public Property Suffix As String = ""
        Public Property DimSetting As Double
        Public Property MinDispValue As Double
        Public Property PairControlValue As Double

        Public Sub New()
            Relationship = ERelationship.Feature
            TypeInfo.ApiType = EApiType.Feature
        End Sub

        Public Sub New(ref As Integer)
            Me.New()
            Me.Ref = ref
        End Sub

        ''' <summary>
        ''' The token that stands for entry <paramref name="index"/> of AdditionalStatusData in a
        ''' status text; the displayed status shows the entry in its place.
        ''' </summary>
        Public Shared Function GetAdditionalDataToken(index As Integer) As String
            Return "@%" & index.ToString(CultureInfo.InvariantCulture) & "@"
        End Function

        ''' <summary>
        ''' The text with every additional-data token replaced by its entry (a token without an
        ''' entry becomes empty).
        ''' </summary>
        Public Function ReplaceAdditionalDataTokens(text As String) As String
            If String.IsNullOrEmpty(text) OrElse Not text.Contains("@%") Then Return text
            Dim iStart As Integer = text.IndexOf("@%", StringComparison.Ordinal)
            Do While iStart >= 0
                Dim iEnd As Integer = text.IndexOf("@"c, iStart + 2)
                If iEnd < 0 Then Exit Do
                Dim iIndex As Integer
                If Integer.TryParse(text.Substring(iStart + 2, iEnd - iStart - 2), iIndex) Then
                    Dim sEntry As String = ""
                    If iIndex >= 0 AndAlso AdditionalStatusData IsNot Nothing AndAlso iIndex < AdditionalStatusData.Count Then sEntry = AdditionalStatusData(iIndex)
                    text = text.Substring(0, iStart) & sEntry & text.Substring(iEnd + 1)
                    iStart = text.IndexOf("@%", iStart + sEntry.Length, StringComparison.Ordinal)
                Else
                    iStart = text.IndexOf("@%", iStart + 2, StringComparison.Ordinal)
                End If
            Loop
            Return text
        End Function

        ''' <summary>The status graphic for the value, or Nothing.</summary>
        Public Function GetStatusGraphicForValue(value As Double) As StatusGraphic
            For Each oGraphic In StatusGraphics
                If oGraphic IsNot Nothing AndAlso oGraphic.IsValueInRange(value) Then Return oGraphic
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The status text when one is set; otherwise the label of the status graphic for the value,
        ''' with the additional-data tokens filled in; otherwise the value.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayedStatus As String
            Get
                If StatusString <> "" Then Return ReplaceAdditionalDataTokens(StatusString)
                Dim oGraphic As StatusGraphic = GetStatusGraphicForValue(Value)
                If oGraphic IsNot Nothing Then
                    Dim sLabel As String = oGraphic.GetLabelForValue(Value)
                    If sLabel <> "" Then Return ReplaceAdditionalDataTokens(sLabel)
                End If
                Return Value.ToString(CultureInfo.InvariantCulture)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A device prepared by DeviceFactory, for IHsController.CreateDevice.
    ''' </summary>
    Public Class NewDeviceData

        Public ReadOnly Property Device As HsDevice

        Public Sub New(device As HsDevice)
            Me.Device = device
        End Sub

    End Class

    ''' <summary>
    ''' A feature prepared by FeatureFactory, for IHsController.CreateFeatureForDevice.
    ''' </summary>
    Public Class NewFeatureData

        Public ReadOnly Property Feature As HsFeature
        ''' <summary>The device the feature is to join.</summary>
        Public ReadOnly Property DeviceRef As Integer

        Public Sub New(feature As HsFeature, deviceRef As Integer)
            Me.Feature = feature
            Me.DeviceRef = deviceRef
        End Sub

    End Class

    ''' <summary>
    ''' Builds a new device step by step.
    ''' </summary>
    Public Class DeviceFactory

        Private ReadOnly _device As New HsDevice

        Private Sub New()
        End Sub

        Public Shared Function CreateDevice(pluginId As String) As DeviceFactory
            Dim fac As New DeviceFactory
            fac._device.Interface = If(pluginId, "")
            Return fac
        End Function

        Public Function WithName(name As String) As DeviceFactory
            _device.Name = If(name, "")
            Return Me
        End Function

        Public Function WithLocation(location As String) As DeviceFactory
            _device.Location = If(location, "")
            Return Me
        End Function

        Public Function WithLocation2(location2 As String) As DeviceFactory
            _device.Location2 = If(location2, "")
            Return Me
        End Function

        Public Function AsType(deviceType As EDeviceType, deviceSubType As Integer) As DeviceFactory
            _device.TypeInfo = New TypeInfo With {.ApiType = EApiType.Device, .Type = deviceType, .SubType = deviceSubType}
            Return Me
        End Function

        ''' <summary>The device as built so far, ready for IHsController.CreateDevice.</summary>
        Public Function PrepareForHs() As NewDeviceData
            Return New NewDeviceData(_device)
        End Function

    End Class

    ''' <summary>
    ''' Builds a new feature step by step.
    ''' </summary>
    Public Class FeatureFactory

        Private ReadOnly _feature As New HsFeature

        Private Sub New()
        End Sub

        Public Shared Function CreateFeature(pluginId As String) As FeatureFactory
            Dim fac As New FeatureFactory
            fac._feature.Interface = If(pluginId, "")
            Return fac
        End Function

        Public Function WithName(name As String) As FeatureFactory
            _feature.Name = If(name, "")
            Return Me
        End Function

        Public Function WithLocation(location As String) As FeatureFactory
            _feature.Location = If(location, "")
            Return Me
        End Function

        Public Function WithLocation2(location2 As String) As FeatureFactory
            _feature.Location2 = If(location2, "")
            Return Me
        End Function

        Public Function AsType(featureType As EFeatureType, featureSubType As Integer) As FeatureFactory
            _feature.TypeInfo = New TypeInfo With {.ApiType = EApiType.Feature, .Type = featureType, .SubType = featureSubType}
            Return Me
        End Function

        ''' <summary>The feature as built so far, to join the device, ready for IHsController.CreateFeatureForDevice.</summary>
        Public Function PrepareForHsDevice(deviceRef As Integer) As NewFeatureData
            _feature.AssociatedDevices = New HashSet(Of Integer) From {deviceRef}
            Return New NewFeatureData(_feature, deviceRef)
        End Function

    End Class

End Namespace
