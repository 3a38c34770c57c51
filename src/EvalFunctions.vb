Option Strict Off
Option Explicit On

''' <summary>
''' The environment handed to the Eval3 evaluator for "&lt;&lt;...&gt;&gt;" blocks and transform
''' expressions. Its public methods can be named in an expression, for example
''' ROUND(($$PAYLOAD:-32)/1.8,1), LIMIT(ROUND($$PAYLOAD:*100/4,0),0,100), INT($$VALUE:/2)*2,
''' RGBDEC($$VALUE:), CASE($$VALUE:,"0;1","a;b") or If($$VALUE:&lt;0,"$$LABEL:","$$VALUE:").
''' </summary>
Public Class EvalFunctions

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Rounds half away from zero, so ROUND(2.5,0) is 3.
    ''' </summary>
    Public Function Round(ByVal value As Double, Optional ByVal digits As Integer = 0) As Double
        Return Math.Round(value, digits, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The value held between nMin and nMax.
    ''' </summary>
    Public Function Limit(ByVal value As Double, ByVal nMin As Double, ByVal nMax As Double) As Double
        If value < nMin Then Return nMin
        If value > nMax Then Return nMax
        Return value
    End Function

    ''' <summary>
    ''' The largest whole number not above the value, as VB's Int.
    ''' </summary>
    Public Function Int(ByVal value As Double) As Double
        Return Math.Floor(value)
    End Function

    ''' <summary>
    ''' The whole part, cutting toward zero, as VB's Fix.
    ''' </summary>
    Public Function Fix(ByVal value As Double) As Double
        Return Math.Truncate(value)
    End Function

    ''' <summary>
    ''' The remainder of value / divisor with the sign of value, as VB's Mod.
    ''' </summary>
    Public Function [Mod](ByVal value As Double, ByVal divisor As Double) As Double
        Return value Mod divisor
    End Function

    Public Function Abs(ByVal value As Double) As Double
        Return Math.Abs(value)
    End Function

    Public Function Sqrt(ByVal value As Double) As Double
        Return Math.Sqrt(value)
    End Function

    Public Function Min(ByVal value1 As Double, ByVal value2 As Double) As Double
        Return Math.Min(value1, value2)
    End Function

    Public Function Max(ByVal value1 As Double, ByVal value2 As Double) As Double
        Return Math.Max(value1, value2)
    End Function

    Public Function Pow(ByVal value As Double, ByVal power As Double) As Double
        Return Math.Pow(value, power)
    End Function

    Public Function Log(ByVal value As Double) As Double
        Return Math.Log(value)
    End Function

    Public Function Log10(ByVal value As Double) As Double
        Return Math.Log10(value)
    End Function

    Public Function Exp(ByVal value As Double) As Double
        Return Math.Exp(value)
    End Function

    Public Function Sin(ByVal value As Double) As Double
        Return Math.Sin(value)
    End Function

    Public Function Cos(ByVal value As Double) As Double
        Return Math.Cos(value)
    End Function

    Public Function Tan(ByVal value As Double) As Double
        Return Math.Tan(value)
    End Function

    Public Function Atan(ByVal value As Double) As Double
        Return Math.Atan(value)
    End Function

    ''' <summary>
    ''' bTest ? vTrue : vFalse. Both are already evaluated when this is called.
    ''' </summary>
    Public Function [If](ByVal bTest As Boolean, ByVal vTrue As Object, ByVal vFalse As Object) As Object
        If bTest Then Return vTrue
        Return vFalse
    End Function

    Public Function IIf(ByVal bTest As Boolean, ByVal vTrue As Object, ByVal vFalse As Object) As Object
        If bTest Then Return vTrue
        Return vFalse
    End Function

    ''' <summary>
    ''' Looks the value up in the ";" separated sKeys and returns the entry at the same place in
    ''' the ";" separated sValues. With no match, the entry after the last key is returned when
    ''' sValues has one, otherwise the value itself. CASE(-2,"-3;-2;-1","a;b;c;d") is "b" and
    ''' CASE(40,"-3;-2;-1","a;b;c;d") is "d".
    ''' </summary>
    Public Function [Case](ByVal value As Object, ByVal sKeys As String, ByVal sValues As String) As String
        Dim sValue As String = If(value Is Nothing, "", value.ToString)
        Dim asKeys() As String = sKeys.Split(";"c)
        Dim asValues() As String = sValues.Split(";"c)
        For i As Integer = 0 To asKeys.Length - 1
            Dim bMatch As Boolean
            If IsNumeric(sValue) AndAlso IsNumeric(asKeys(i)) Then
                bMatch = (CDbl(sValue) = CDbl(asKeys(i)))
            Else
                bMatch = (sValue = asKeys(i))
            End If
            If bMatch Then
                If i < asValues.Length Then Return asValues(i)
                Return sValue
            End If
        Next
        If asValues.Length > asKeys.Length Then Return asValues(asKeys.Length)
        Return sValue
    End Function

    ''' <summary>
    ''' A colour as decimal "r:g:b". The colour is a number (16744448) or hex text ("FF8000" or
    ''' "#FF8000"); both give "255:128:0".
    ''' </summary>
    Public Function RGBDEC(ByVal color As Object) As String
        Dim iColor As Integer
        Dim sColor As String = If(color Is Nothing, "", color.ToString.Trim)
        If sColor.StartsWith("#") Then
            iColor = Convert.ToInt32(sColor.Substring(1), 16)
        ElseIf IsNumeric(sColor) Then
            iColor = CInt(CDbl(sColor))
        Else
            iColor = Convert.ToInt32(sColor, 16)
        End If
        Dim r As Integer = (iColor >> 16) And &HFF
        Dim g As Integer = (iColor >> 8) And &HFF
        Dim b As Integer = iColor And &HFF
        Return r.ToString & ":" & g.ToString & ":" & b.ToString
    End Function

End Class
