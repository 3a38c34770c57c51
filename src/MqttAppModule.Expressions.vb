Imports HomeSeer.PluginSdk
Imports System.Timers
Imports System.Reflection
Imports System.Web
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Reflection.Emit

Partial Module MqttAppModule




    ''' <summary>
    ''' Applies a pattern setting held in three slots. sRegex(0) is the pattern, and sRegex(2) = "1"
    ''' selects match mode. In match mode sRegex(1) is the 1-based match number; otherwise it is the
    ''' replacement text. Any exception is logged and the input comes back unchanged.
    ''' </summary>
    Public Function ApplyRegEx(ByVal sRegex() As String, sValueIn As String) As String

		Dim sValueOut As String
        Try
            ' An empty pattern turns the step off.
            If (sRegex(0) = "") Then
                'If there's no regex return original string
                sValueOut = sValueIn
                Return sValueOut
            End If


            If (sRegex(2) = "1") Then
				'Match Regex - return matched value
				Dim ctr As Integer

				' A non-numeric index, or one below 1, means the first match.
				If IsNumeric(sRegex(1)) Then
					ctr = CInt(sRegex(1))
					If ctr < 1 Then ctr = 1
				Else
					ctr = 1
				End If
				sValueOut = ""
				Dim regex As Regex = New Regex(sRegex(0))
                ' Stops at the requested match. When there are fewer matches, the last one found
                ' is kept, and no match leaves "". For example, pattern \d+ on "a1b22c333" gives
                ' "22" for index 2 and "333" for index 5.
                For Each m As Match In regex.Matches(sValueIn)
                    sValueOut = m.Value
                    ctr -= 1
                    If (ctr <= 0) Then
                        Exit For
                    End If
                Next m
            Else
                'Replace Regex 
                Dim rep As String = sRegex(1)
                If (rep = "") Then
                    rep = String.Empty
                End If
                sValueOut = System.Text.RegularExpressions.Regex.Replace(sValueIn, sRegex(0), rep)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ApplyRegEx " & sValueIn & ", Pattern=" & sRegex(0) & ", Replace=" & sRegex(1) & ", Match=" & sRegex(2), ex)
            sValueOut = sValueIn
        End Try
        Return sValueOut
    End Function

    Public Function ApplyExpression(ByVal sTransformExpression As String) As Object
        ' Starts as the expression text, so a parse or evaluation failure returns the input
        ' unchanged.
        Dim ReturnValue As Object = sTransformExpression
        Try
            Dim eParser As New Eval3.Evaluator(Eval3.eParserSyntax.Vb, False)

            ' Makes the EvalFunctions methods callable by name inside expressions.
            eParser.AddEnvironmentFunctions(New EvalFunctions())

            Dim p As Eval3.opCode = Nothing

            p = eParser.Parse(sTransformExpression)

            Dim v As Object = p.value
            ReturnValue = v

            If gDebugLog AndAlso Not gDebugExcludeExpressions Then
                If Not (ReturnValue Is Nothing) Then
                    hsCommon.hsWritelog(MqttAppModule.PLUGIN_DEBUG, "ApplyExpression " & sTransformExpression & " Result=" & ReturnValue.ToString)
                Else
                    hsCommon.hsWritelog(MqttAppModule.PLUGIN_DEBUG, "ApplyExpression " & sTransformExpression & " Result is Nothing")
                End If
            End If

        Catch ex As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_DEBUG, "ApplyExpression " & sTransformExpression, ex)
        End Try
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Builds the final value for a report. Payload markers in the expression are replaced first,
    ''' and then the expression is either run as a script or evaluated by ApplyExpression. Any
    ''' exception in that last step gives "".
    ''' </summary>
    Private Function PayloadSubstitution(ByVal oMQTT As MqttReport, snValueIn As String) As Object
        Dim retSub As Object
        Dim sTransformExpression As String = oMQTT.Transform.Expression
        Dim sValueIn As String
        Dim iPos1 As Integer = 1
        Dim iPos2 As Integer
        Dim s1 As String

		' Negative-exponent numbers are written out as plain decimals, so the expression parser
		' sees an ordinary number. For example, "1.5E-3" gives iPos2 4 and exponent 3, so "0." &
		' "00" & "1" & "5" gives "0.0015"; "-2.5E-2" gives "-0.025".
		iPos2 = InStr(snValueIn, "E-")
		If iPos2 > 0 AndAlso IsNumeric(snValueIn) Then
			s1 = "0000000000"
			Dim i As Integer = CInt(snValueIn.Substring(iPos2 + 1))
			If snValueIn.StartsWith("-") Then
				sValueIn = "-0." & s1.Substring(0, i - 1) & snValueIn.Substring(1, 1) & snValueIn.Substring(3, Math.Max(0, iPos2 - 4))
			Else
				sValueIn = "0." & s1.Substring(0, i - 1) & snValueIn.Substring(0, 1) & snValueIn.Substring(2, Math.Max(0, iPos2 - 3))
			End If
		Else
			sValueIn = snValueIn
		End If

		'Replace instances of $$PAYLOAD in Expression with the value from the subscribed topic
		'Note: Provision to reference any of multiple payloads, only one subscription is currently supported

		If gDebugLog AndAlso Not gDebugExcludeExpressions Then
			hsCommon.hsWritelog(PLUGIN_DEBUG, "PayloadSubstitution value " & sValueIn & ", Payload " & oMQTT.Payload & ", Expression " & sTransformExpression)
		End If

		Do While iPos1 > 0
            ' "$$PAYLOAD:" is 10 characters, so Substring(iPos1 + 9) is the text after it and
            ' Substring(0, iPos1 - 1) is the text before it. For example, "$$PAYLOAD:*2" with
            ' value 5 becomes "5*2". A marker followed by "(" is left for ExpandedPayload.
            iPos1 = InStr(iPos1, sTransformExpression, "$$PAYLOAD:", CompareMethod.Text)
            If iPos1 > 0 Then
                'replace it while ignoring any index following, (n)
                If (sTransformExpression.Length > iPos1 + 9) AndAlso (sTransformExpression.Substring(iPos1 + 9, 1) = "(") Then
                    'Index handled in Expanded Payload
                ElseIf (sTransformExpression.Length > iPos1 + 9) Then
                    sTransformExpression = sTransformExpression.Substring(0, iPos1 - 1) & sValueIn & sTransformExpression.Substring(iPos1 + 9)
                Else
                    sTransformExpression = sTransformExpression.Substring(0, iPos1 - 1) & sValueIn
                    Exit Do
                End If
                ' Moves the search past this point, so a skipped indexed marker is not found
                ' again.
                iPos1 += 1
            End If
        Loop

		Try
			Dim v As Object = Nothing
			' An expression such as "calc.vb(x;y)" runs a script instead. Here iVB is 5, the
			' parameters are "x;y" and sFunc is "calc.vb".
			Dim iVB As Integer = InStr(Replace(sTransformExpression, " ", ""), ".vb(")
			If iVB > 0 Then
				Dim sParams As String = ""
                ' With no parameters, the script still gets one empty string argument.
                Dim sA As String() = {sParams}

                Dim iPos As Integer = InStr(iVB + 1, sTransformExpression, ")")
                If iPos > 0 Then
                    sParams = (sTransformExpression.Substring(iVB + 3, iPos - iVB - 4)).Trim
                End If

                Dim sFunc As String
                If sParams <> "" Then
                    'Split up parameters to array sA
                    Dim sP() As String = sParams.Split(";"c)
                    ReDim sA(sP.Length - 1)
                    For iPos = 0 To sP.Length - 1
                        ' Each parameter is expanded on its own, so it may hold payload markers.
                        sA(iPos) = ExpandedPayload(sP(iPos), oMQTT, "", 0, "")
                    Next
                End If

				sFunc = sTransformExpression.Substring(0, iVB + 2)
				' Calls Main of the named script with the expanded parameters, and its return
				' value becomes the result.
				v = hs.RunScriptFunc(sFunc, "Main", sA, True, True)
			Else
				Dim sTransform As String = ExpandedPayload(sTransformExpression, oMQTT, "", 0, "")
				v = ApplyExpression(sTransform)
			End If
            retSub = v
        Catch ex As Exception
            retSub = ""
        End Try

        Return retSub

    End Function

    ''' <summary>
    ''' Stores String Values To HS Device As String data type. Advantage is no rounding occurs. Use for Double , or Text Values
    ''' </summary>
    ''' <param name="oMQTT"></param>
    ''' <param name="sValue"></param>
    ''' <returns>True if message has changed</returns>
    Private Function StoreString(oMQTT As MqttReport, sValue As String) As Boolean
        Dim retChanged As Boolean
        Dim RefId As Integer = oMQTT.Ref
		' Read before the update, so the comparison below is against the previous status text.
		Dim existingMessage As String = CStr(hs.GetPropertyByRef(RefId, Devices.EProperty.StatusString))
		Dim sString As String

		If (oMQTT.Transform.Expression <> "") Then
			sString = PayloadSubstitution(oMQTT, sValue).ToString
		Else
			sString = sValue
		End If

		hs.UpdateFeatureValueStringByRef(RefId, sString)
		retChanged = (sString <> existingMessage)
		Return retChanged

	End Function


End Module
