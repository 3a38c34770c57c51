' Stand-in for System.Web.DataVisualization, whose chart renderer cannot run under Mono: the chart types, enums and members VALNEVIA calls, and a plain renderer that draws the series with System.Drawing.
Option Strict On
Option Explicit On
Imports System.Collections.ObjectModel
Imports System.Drawing

Namespace System.Web.UI.DataVisualization.Charting

    ''' <summary>
    ''' Point is first, so a ChartInfo whose SeriesType was never set holds Point.
    ''' </summary>
    Public Enum SeriesChartType
        ''' <summary>
        ''' Only three of the library's chart types are here; the library's enum holds many more,
        ''' such as Line and Pie.
        ''' </summary>
        Point
        StepLine
        Column
    End Enum

    Public Enum ChartValueType
        ''' <summary>
        ''' Double is first, so an unset XValueType or YValueType is Double here, where the library
        ''' defaults to Auto.
        ''' </summary>
        [Double]
        DateTime
    End Enum

    Public Enum DateTimeIntervalType
        Auto
        Minutes
        Hours
        Days
    End Enum

    Public Enum GradientStyle
        None
        TopBottom
    End Enum

    Public Enum ChartDashStyle
        Solid
        Dash
    End Enum

    Public Enum AxisEnabled
        ''' <summary>
        ''' Only Auto is here, so an axis cannot be switched off as it can in the library with
        ''' False.
        ''' </summary>
        Auto
    End Enum

    Public Enum MarkerStyle
        None
    End Enum

    Public Enum LabelOutsidePlotAreaStyle
        ''' <summary>
        ''' Only No is here, so an unset AllowOutsidePlotArea is No, where the library's default is
        ''' Partial.
        ''' </summary>
        No
    End Enum

    Public Enum ChartImageFormat
        ''' <summary>
        ''' Only PNG and JPEG are here; the library also writes formats such as BMP, GIF and TIFF.
        ''' </summary>
        Png
        Jpeg
    End Enum

    Public Enum AxisType
        Primary
        Secondary
    End Enum

    Public Enum IntervalAutoMode
        ''' <summary>
        ''' Only VariableCount is here, so it is also the default, where the library defaults to
        ''' FixedCount.
        ''' </summary>
        VariableCount
    End Enum

    Public Enum Docking
        ''' <summary>
        ''' Only Top is here, so a legend docks at the top by default, where the library's default
        ''' is Right.
        ''' </summary>
        Top
    End Enum

    Public Enum ChartHatchStyle
        None
    End Enum

    Public Enum AntiAliasingStyles
        All
    End Enum

    Public MustInherit Class ChartNamedElement
        Public Property Name As String = ""
    End Class

    ''' <summary>
    ''' Elements kept in order and found by index or by name.
    ''' </summary>
    Public Class ChartNamedElementCollection(Of T As {ChartNamedElement, New})
        Inherits Collection(Of T)

        ''' <summary>
        ''' Throws when no element has the name.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Dim oFound As T = FindByName(name)
                If oFound Is Nothing Then Throw New ArgumentException("No chart element named '" & name & "'")
                Return oFound
            End Get
        End Property

        Public Function FindByName(name As String) As T
            For Each oElement As T In Me
                If oElement.Name = name Then Return oElement
            Next
            Return Nothing
        End Function

        Public Function IsUniqueName(name As String) As Boolean
            Return FindByName(name) Is Nothing
        End Function

        ''' <summary>
        ''' Adds a new element with the name; throws when the name is taken.
        ''' </summary>
        Public Overloads Function Add(name As String) As T
            If Not IsUniqueName(name) Then Throw New ArgumentException("A chart element named '" & name & "' already exists")
            Dim oElement As New T
            oElement.Name = name
            Add(oElement)
            Return oElement
        End Function
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValues As Double()
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        ''' <summary>
        ''' Returns the index of the new point.
        ''' </summary>
        Public Function AddXY(xValue As Double, ParamArray yValue As Double()) As Integer
            Add(New DataPoint With {.XValue = xValue, .YValues = yValue})
            Return Count - 1
        End Function
    End Class

    Public Class DataPointCustomProperties
        Public Property BorderWidth As Integer = 1
        Public Property MarkerStyle As MarkerStyle
    End Class

    Public Class SmartLabelStyle
        Public Property Enabled As Boolean = True
        Public Property AllowOutsidePlotArea As LabelOutsidePlotAreaStyle
    End Class

    ''' <summary>
    ''' Color left empty draws in a colour of its own by the series' place.
    ''' </summary>
    Public Class Series
        Inherits ChartNamedElement
        Public ReadOnly Property Points As New DataPointCollection
        Public Property Legend As String = "Default"
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property YAxisType As AxisType
        Public Property XValueType As ChartValueType
        Public Property YValueType As ChartValueType
        Public Property Color As Color = Color.Empty
        Public Property BackSecondaryColor As Color = Color.Empty
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderWidth As Integer = 1
        Public Property BorderDashStyle As ChartDashStyle
        Public ReadOnly Property EmptyPointStyle As New DataPointCustomProperties
        Public ReadOnly Property SmartLabelStyle As New SmartLabelStyle
    End Class

    Public Class LabelStyle
        Public Property Format As String = ""
        Public Property ForeColor As Color = Color.Black
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 8)
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class TickMark
        Inherits Grid
    End Class

    ''' <summary>
    ''' Minimum and Maximum are NaN until set: the range then comes from the data.
    ''' </summary>
    Public Class Axis
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property Interval As Double
        Public Property IntervalType As DateTimeIntervalType
        Public Property IntervalAutoMode As IntervalAutoMode
        Public Property Enabled As AxisEnabled
        Public ReadOnly Property LabelStyle As New LabelStyle
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property MinorGrid As New Grid With {.Enabled = False}
        Public ReadOnly Property MajorTickMark As New TickMark
        Public ReadOnly Property MinorTickMark As New TickMark With {.Enabled = False}
        Public Property LineColor As Color = Color.Black
        Public Property Title As String = ""
        Public Property TitleAlignment As StringAlignment = StringAlignment.Center
        Public Property TitleFont As Font = New Font(FontFamily.GenericSansSerif, 8)
        Public Property TitleForeColor As Color = Color.Black
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement
        Public Property BackColor As Color = Color.Empty
        Public Property BackSecondaryColor As Color = Color.Empty
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderColor As Color = Color.Black
        Public Property BorderDashStyle As ChartDashStyle
        Public Property ShadowOffset As Integer
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
        Public ReadOnly Property AxisY2 As New Axis
    End Class

    Public Class Legend
        Inherits ChartNamedElement
        Public Property Enabled As Boolean = True
        Public Property IsDockedInsideChartArea As Boolean
        Public Property DockedToChartArea As String = ""
        Public Property Docking As Docking
        Public Property Alignment As StringAlignment = StringAlignment.Near
        Public Property TextWrapThreshold As Integer = 25
        Public Property BackColor As Color = Color.Empty
        Public Property ForeColor As Color = Color.Black
    End Class

    Public Class Title
        Inherits ChartNamedElement
        Public Property Text As String = ""
        Public Property Alignment As ContentAlignment = ContentAlignment.MiddleCenter
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 8)
        Public Property ForeColor As Color = Color.Black
    End Class

    Public Class Chart
        Implements IDisposable
        Public ReadOnly Property Series As New ChartNamedElementCollection(Of Series)
        Public ReadOnly Property ChartAreas As New ChartNamedElementCollection(Of ChartArea)
        Public ReadOnly Property Legends As New ChartNamedElementCollection(Of Legend)
        Public ReadOnly Property Titles As New ChartNamedElementCollection(Of Title)
        Public Property BackColor As Color = Color.White
        Public Property BackSecondaryColor As Color = Color.Empty
        Public Property BackHatchStyle As ChartHatchStyle
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderColor As Color = Color.White
        Public Property BorderWidth As Integer = 1
        Public Property AntiAliasing As AntiAliasingStyles
        Public Property Width As Integer = 300
        Public Property Height As Integer = 300

        ''' <summary>
        ''' Draws the chart and writes it to the file in the format asked.
        ''' </summary>
        Public Sub SaveImage(imageFileName As String, format As ChartImageFormat)
            ' A width or height under 50 pixels is raised to 50 here, where the library draws at
            ' the size that was set.
            Using oBitmap As New Bitmap(Math.Max(Width, 50), Math.Max(Height, 50))
                Using g As Graphics = Graphics.FromImage(oBitmap)
                    ChartRenderer.Draw(Me, g, New Rectangle(0, 0, oBitmap.Width, oBitmap.Height))
                End Using
                oBitmap.Save(imageFileName, If(format = ChartImageFormat.Jpeg, Drawing.Imaging.ImageFormat.Jpeg, Drawing.Imaging.ImageFormat.Png))
            End Using
        End Sub

        ''' <summary>
        ''' The chart holds no drawing resources between draws, so there is nothing to release.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
