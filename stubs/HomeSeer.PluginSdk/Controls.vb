' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
' Namespace HomeSeer.PluginSdk.Devices.Controls: the controls of a feature and the control events they raise.
' Several members carry more than one name because the callers spell them more than one way; such
' names share one value.

Imports HomeSeer.PluginSdk.Devices

Namespace HomeSeer.PluginSdk.Devices.Controls

    ''' <summary>
    ''' How a control is drawn.
    ''' </summary>
    Public Enum EControlType
        Button = 1
        ValueRangeDropDown = 2
        ValueRangeSlider = 3
        TextBoxNumber = 4
        TextBox_Number = 4
        TextBoxString = 5
        TextSelectList = 6
        SingleTextFromList = 7
        RadioOption = 8
        ColorPicker = 9
        Values = 10
    End Enum

    ''' <summary>
    ''' What a control does, for voice and event use.
    ''' </summary>
    Public Enum EControlUse
        NotSpecified = 0
        [On] = 1
        [Off] = 2
        [Dim] = 3
        OnAlternate = 4
        HeatSetPoint = 5
        HeatingSetPoint = 5
        CoolSetPoint = 6
        CoolingSetPoint = 6
        SetPoint = 7
        ThermModeOff = 8
        ThermModeHeat = 9
        ThermModeCool = 10
        ThermModeAuto = 11
        ThermFanAuto = 12
        ThermFanOn = 13
        ColorControl = 14
    End Enum

    ''' <summary>
    ''' One control of a feature: a single target value or, when IsRange, a range of values.
    ''' </summary>
    <Serializable>
    Public Class StatusControl

        Public Property ControlType As EControlType
        Public Property ControlUse As EControlUse = EControlUse.NotSpecified
        Public Property Label As String = ""
        Public Property IsRange As Boolean
        Public Property TargetValue As Double
        Public Property TargetRange As ValueRange = New ValueRange(0, 0)

        Public Sub New(controlType As EControlType)
            Me.ControlType = controlType
        End Sub

        ''' <summary>
        ''' True when the value is this control's target value or, for a range control, lies in its range.
        ''' </summary>
        Public Function IsValueInRange(value As Double) As Boolean
            If IsRange Then
                Return TargetRange IsNot Nothing AndAlso TargetRange.IsValueInRange(value)
            End If
            Return value = TargetValue
        End Function

    End Class

    ''' <summary>
    ''' The controls of one feature.
    ''' </summary>
    <Serializable>
    Public Class StatusControlCollection

        Private ReadOnly _controls As New List(Of StatusControl)

        Public Sub New()
        End Sub

        Public Sub New(controls As IEnumerable(Of StatusControl))
            If controls IsNot Nothing Then _controls.AddRange(controls)
        End Sub

        ''' <summary>The controls, in the order they were added.</summary>
        Public ReadOnly Property Values As List(Of StatusControl)
            Get
                Return New List(Of StatusControl)(_controls)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _controls.Count
            End Get
        End Property

        Public Sub Add(control As StatusControl)
            If control IsNot Nothing Then _controls.Add(control)
        End Sub

        Public Function Remove(control As StatusControl) As Boolean
            Return _controls.Remove(control)
        End Function

        ''' <summary>
        ''' The controls whose target value lies in min..max, or whose range overlaps it.
        ''' </summary>
        Public Function GetControlsForRange(min As Double, max As Double) As List(Of StatusControl)
            Dim oList As New List(Of StatusControl)
            For Each oControl In _controls
                If oControl.IsRange Then
                    If oControl.TargetRange IsNot Nothing AndAlso oControl.TargetRange.Min <= max AndAlso oControl.TargetRange.Max >= min Then oList.Add(oControl)
                ElseIf oControl.TargetValue >= min AndAlso oControl.TargetValue <= max Then
                    oList.Add(oControl)
                End If
            Next
            Return oList
        End Function

        ''' <summary>
        ''' The first control that answers to the value, or Nothing.
        ''' </summary>
        Public Function GetControlForValue(value As Double) As StatusControl
            For Each oControl In _controls
                If oControl.IsValueInRange(value) Then Return oControl
            Next
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' A control used on a feature: which ref, the value or text sent, and the control it came from.
    ''' </summary>
    Public Class ControlEvent

        Public Property TargetRef As Integer
        Public Property ControlValue As Double
        Public Property ControlString As String = ""
        Public Property ControlType As EControlType
        Public Property ControlUse As EControlUse = EControlUse.NotSpecified
        Public Property Label As String = ""

        Public Sub New()
        End Sub

        Public Sub New(targetRef As Integer)
            Me.TargetRef = targetRef
        End Sub

        ''' <summary>
        ''' The event that using this control on the feature raises.
        ''' </summary>
        Public Sub New(targetRef As Integer, control As StatusControl, value As Double, text As String)
            Me.TargetRef = targetRef
            ControlValue = value
            ControlString = If(text, "")
            If control IsNot Nothing Then
                ControlType = control.ControlType
                ControlUse = control.ControlUse
                Label = control.Label
            End If
        End Sub

    End Class

End Namespace
