' Stand-in for Eval3, which no registry serves: the evaluator VALNEVIA calls, handing the work to DynamicExpresso after turning the VB syntax into its C#-like one.
Option Strict On
Option Explicit On
Imports System.Reflection
Imports System.Text
Imports DynamicExpresso

Namespace Eval3

    Public Enum eParserSyntax
        Vb
    End Enum

    ''' <summary>
    ''' Parses one VB expression. The public methods, properties and fields of the objects given to
    ''' AddEnvironmentFunctions can be named in it bare, as name(…) or name.
    ''' </summary>
    Public Class Evaluator
        Private Const CONCAT As String = ChrW(1) & "&"
        Private Const POWER As String = ChrW(1) & "^"

        Private ReadOnly bCaseSensitive As Boolean
        Private ReadOnly oEnvironments As New List(Of Object)

        ''' <summary>
        ''' The syntax argument is ignored in this stub, so every expression is read as VB, unlike
        ''' Eval3, where the syntax given chooses which language the expression is parsed as.
        ''' </summary>
        Public Sub New(syntax As eParserSyntax, caseSensitive As Boolean)
            bCaseSensitive = caseSensitive
        End Sub

        Public Sub AddEnvironmentFunctions(environment As Object)
            If environment IsNot Nothing Then oEnvironments.Add(environment)
        End Sub

        ''' <summary>
        ''' Throws when the expression does not parse; the value is computed when opCode.value is read.
        ''' </summary>
        Public Function Parse(expression As String) As opCode
            Dim oOptions As InterpreterOptions = If(bCaseSensitive, InterpreterOptions.Default, InterpreterOptions.DefaultCaseInsensitive)
            Dim oInterpreter As New Interpreter(oOptions Or InterpreterOptions.LateBindObject)
            For i As Integer = 0 To oEnvironments.Count - 1
                oInterpreter.SetVariable("env" & i.ToString, oEnvironments(i))
            Next
            Return New opCode(oInterpreter.Parse(ToCSharp(expression)))
        End Function

        ''' <summary>
        ''' The expression in DynamicExpresso's syntax: VB operators, literals and keywords turned
        ''' into C# ones, a ^ b into Math.Pow(a, b), a &amp; b into String.Concat(a, b), a / b
        ''' into a floating division, and environment members qualified with their object.
        ''' </summary>
        Private Function ToCSharp(expression As String) As String
            Dim oTokens As List(Of String) = Tokenize(expression)
            ' ^ binds tightest: its operands are the atoms beside it.
            Dim i As Integer = oTokens.IndexOf(POWER)
            While i >= 0
                Dim iStart As Integer = AtomStart(oTokens, i - 1)
                Dim iEnd As Integer = AtomEnd(oTokens, i + 1)
                Dim sJoined As String = "Math.Pow(" & Join(oTokens, iStart, i - 1) & ", " & Join(oTokens, i + 1, iEnd) & ")"
                oTokens.RemoveRange(iStart, iEnd - iStart + 1)
                oTokens.Insert(iStart, sJoined)
                i = oTokens.IndexOf(POWER)
            End While
            ' & binds below + and -, above comparisons and logic.
            i = oTokens.IndexOf(CONCAT)
            While i >= 0
                Dim iStart As Integer = i
                Dim iDepth As Integer = 0
                While iStart > 0
                    Dim sT As String = oTokens(iStart - 1)
                    If sT = ")" Then iDepth += 1
                    If sT = "(" Then
                        If iDepth = 0 Then Exit While
                        iDepth -= 1
                    End If
                    If iDepth = 0 AndAlso IsBelowConcat(sT) Then Exit While
                    iStart -= 1
                End While
                Dim iEnd As Integer = i
                iDepth = 0
                While iEnd < oTokens.Count - 1
                    Dim sT As String = oTokens(iEnd + 1)
                    If sT = "(" Then iDepth += 1
                    If sT = ")" Then
                        If iDepth = 0 Then Exit While
                        iDepth -= 1
                    End If
                    If iDepth = 0 AndAlso (IsBelowConcat(sT) OrElse sT = CONCAT) Then Exit While
                    iEnd += 1
                End While
                Dim sJoined As String = "String.Concat(" & Join(oTokens, iStart, i - 1) & ", " & Join(oTokens, i + 1, iEnd) & ")"
                oTokens.RemoveRange(iStart, iEnd - iStart + 1)
                oTokens.Insert(iStart, sJoined)
                i = oTokens.IndexOf(CONCAT)
            End While
            Return Join(oTokens, 0, oTokens.Count - 1)
        End Function

        Private Shared Function Join(oTokens As List(Of String), iFrom As Integer, iTo As Integer) As String
            If iTo < iFrom Then Throw New FormatException("Operator without operand")
            Return String.Join(" ", oTokens.GetRange(iFrom, iTo - iFrom + 1))
        End Function

        Private Shared Function IsBelowConcat(sToken As String) As Boolean
            Select Case sToken
                Case ",", "==", "!=", "<", ">", "<=", ">=", "<<", ">>", "!", "&", "|", "^", "&&", "||"
                    Return True
            End Select
            Return False
        End Function

        Private Shared Function IsOperand(sToken As String) As Boolean
            Return sToken.Length > 0 AndAlso (Char.IsLetterOrDigit(sToken(0)) OrElse sToken(0) = "_"c OrElse sToken(0) = """"c OrElse sToken.Length > 1 AndAlso sToken(0) = "."c)
        End Function

        ''' <summary>
        ''' The first token of the operand that ends at iLast: a literal or name, a call, a
        ''' bracketed group, each with any "a.b" members in front.
        ''' </summary>
        Private Shared Function AtomStart(oTokens As List(Of String), iLast As Integer) As Integer
            If iLast < 0 Then Throw New FormatException("Operator without operand")
            Dim i As Integer = iLast
            If oTokens(i) = ")" Then
                Dim iDepth As Integer = 0
                Do
                    If oTokens(i) = ")" Then iDepth += 1
                    If oTokens(i) = "(" Then iDepth -= 1
                    If iDepth = 0 Then Exit Do
                    i -= 1
                    If i < 0 Then Throw New FormatException("Unbalanced brackets")
                Loop
                If i > 0 AndAlso IsOperand(oTokens(i - 1)) Then i -= 1
            ElseIf Not IsOperand(oTokens(i)) Then
                Throw New FormatException("Operator without operand")
            End If
            If i > 1 AndAlso oTokens(i - 1) = "." Then Return AtomStart(oTokens, i - 2)
            Return i
        End Function

        ''' <summary>
        ''' The last token of the operand that starts at iFirst, a leading sign included.
        ''' </summary>
        Private Shared Function AtomEnd(oTokens As List(Of String), iFirst As Integer) As Integer
            If iFirst >= oTokens.Count Then Throw New FormatException("Operator without operand")
            Dim i As Integer = iFirst
            If oTokens(i) = "-" OrElse oTokens(i) = "+" Then Return AtomEnd(oTokens, i + 1)
            If oTokens(i) <> "(" Then
                If Not IsOperand(oTokens(i)) Then Throw New FormatException("Operator without operand")
                If i + 1 >= oTokens.Count OrElse oTokens(i + 1) <> "(" Then
                    If i + 2 < oTokens.Count AndAlso oTokens(i + 1) = "." Then Return AtomEnd(oTokens, i + 2)
                    Return i
                End If
                i += 1
            End If
            Dim iDepth As Integer = 0
            Do
                If oTokens(i) = "(" Then iDepth += 1
                If oTokens(i) = ")" Then iDepth -= 1
                If iDepth = 0 Then Exit Do
                i += 1
                If i >= oTokens.Count Then Throw New FormatException("Unbalanced brackets")
            Loop
            If i + 2 < oTokens.Count AndAlso oTokens(i + 1) = "." Then Return AtomEnd(oTokens, i + 2)
            Return i
        End Function

        Private Function Tokenize(s As String) As List(Of String)
            Dim oTokens As New List(Of String)
            Dim i As Integer = 0
            While i < s.Length
                Dim c As Char = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = """"c Then
                    Dim sb As New StringBuilder("""")
                    i += 1
                    While True
                        If i >= s.Length Then Throw New FormatException("Unterminated string")
                        If s(i) = """"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = """"c Then
                                sb.Append("\""")
                                i += 2
                            Else
                                i += 1
                                Exit While
                            End If
                        Else
                            If s(i) = "\"c Then sb.Append("\")
                            sb.Append(s(i))
                            i += 1
                        End If
                    End While
                    oTokens.Add(sb.Append("""").ToString)
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim j As Integer = i
                    While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                        j += 1
                    End While
                    If j < s.Length AndAlso (s(j) = "E"c OrElse s(j) = "e"c) Then
                        j += 1
                        If j < s.Length AndAlso (s(j) = "+"c OrElse s(j) = "-"c) Then j += 1
                        While j < s.Length AndAlso Char.IsDigit(s(j))
                            j += 1
                        End While
                    End If
                    oTokens.Add(s.Substring(i, j - i))
                    i = j
                ElseIf c = "&"c AndAlso i + 2 < s.Length AndAlso Char.ToUpper(s(i + 1)) = "H"c AndAlso Uri.IsHexDigit(s(i + 2)) Then
                    Dim j As Integer = i + 2
                    While j < s.Length AndAlso Uri.IsHexDigit(s(j))
                        j += 1
                    End While
                    oTokens.Add("0x" & s.Substring(i + 2, j - i - 2))
                    i = j
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim j As Integer = i
                    While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c)
                        j += 1
                    End While
                    Dim sName As String = s.Substring(i, j - i)
                    i = j
                    While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                        j += 1
                    End While
                    ' A name right after an operand is an infix keyword, as in "a Mod (b)".
                    Dim bAfterOperand As Boolean = oTokens.Count > 0 AndAlso (IsOperand(oTokens(oTokens.Count - 1)) OrElse oTokens(oTokens.Count - 1) = ")")
                    Dim bCall As Boolean = j < s.Length AndAlso s(j) = "("c AndAlso Not bAfterOperand
                    Dim bMember As Boolean = oTokens.Count > 0 AndAlso oTokens(oTokens.Count - 1) = "."
                    oTokens.Add(If(bMember, sName, MapName(sName, bCall)))
                Else
                    Dim sTwo As String = If(i + 1 < s.Length, s.Substring(i, 2), "")
                    Select Case sTwo
                        Case "<>"
                            oTokens.Add("!=")
                        Case "<=", ">=", "<<", ">>"
                            oTokens.Add(sTwo)
                        Case Else
                            sTwo = ""
                            Select Case c
                                Case "="c
                                    oTokens.Add("==")
                                Case "&"c
                                    oTokens.Add(CONCAT)
                                Case "^"c
                                    oTokens.Add(POWER)
                                Case "\"c
                                    oTokens.Add("/")
                                Case "/"c
                                    oTokens.Add("/")
                                    oTokens.Add("(double)")
                                Case Else
                                    oTokens.Add(c.ToString)
                            End Select
                    End Select
                    i += If(sTwo = "", 1, 2)
                End If
            End While
            Return oTokens
        End Function

        ''' <summary>
        ''' A VB keyword as its C# operator or literal, an environment member qualified with its
        ''' object (a method named without brackets is called), any other name as written. Mod
        ''' followed by a bracket is a call, as in Mod(a, b).
        ''' </summary>
        Private Function MapName(sName As String, bCall As Boolean) As String
            Select Case sName.ToLowerInvariant
                Case "and" : Return "&"
                Case "or" : Return "|"
                Case "xor" : Return "^"
                Case "not" : Return "!"
                Case "mod" : If Not bCall Then Return "%"
                Case "andalso" : Return "&&"
                Case "orelse" : Return "||"
                Case "true" : Return "true"
                Case "false" : Return "false"
                Case "nothing" : Return "null"
            End Select
            Dim eCompare As StringComparison = If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For i As Integer = 0 To oEnvironments.Count - 1
                Dim oType As Type = oEnvironments(i).GetType
                Dim sEnv As String = "env" & i.ToString & "."
                For Each oMethod As MethodInfo In oType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                    If oMethod.DeclaringType IsNot GetType(Object) AndAlso Not oMethod.IsSpecialName AndAlso String.Equals(oMethod.Name, sName, eCompare) Then
                        If bCall Then Return sEnv & oMethod.Name
                        If oMethod.GetParameters.Length = 0 Then Return sEnv & oMethod.Name & "()"
                    End If
                Next
                If Not bCall Then
                    For Each oMember As MemberInfo In oType.GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                        If (TypeOf oMember Is PropertyInfo OrElse TypeOf oMember Is FieldInfo) AndAlso String.Equals(oMember.Name, sName, eCompare) Then
                            Return sEnv & oMember.Name
                        End If
                    Next
                End If
            Next
            Return sName
        End Function
    End Class

    ''' <summary>
    ''' A parsed expression. Each read of value evaluates it.
    ''' </summary>
    Public Class opCode
        Private ReadOnly oLambda As Lambda

        Friend Sub New(lambda As Lambda)
            oLambda = lambda
        End Sub

        Public ReadOnly Property value As Object
            Get
                Return oLambda.Invoke()
            End Get
        End Property
    End Class

End Namespace
