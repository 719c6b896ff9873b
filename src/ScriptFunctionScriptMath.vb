''' <summary>
''' Evaluates one arithmetic operation, chosen by a numeric code, on two values. It stores the
''' result as text in the internal %mathresult% variable and also in a script variable when the
''' fourth parameter names one. Both operands must pass IsNumeric, except that code 7 (absolute
''' value) needs only the first. A non-numeric operand or an unknown code returns a failure result
''' without setting any variable.
''' </summary>
Public Class ScriptFunctionScriptMath

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptMath)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost,
                                                    ByVal scriptInstance As IScriptInstance,
                                                    ByVal parameters As ScriptParameters,
                                                    ByVal token As String) As ScriptFunctionResult
        Dim vvA As String = parameters.ProcessedParameters(0)
        Dim vvB As String = parameters.ProcessedParameters(2)
        If IsNumeric(vvA) Then
            ' Code 7 uses only A, so a non-numeric B is accepted for it. Double.TryParse then
            ' leaves vB at 0, which that case never reads.
            If IsNumeric(vvB) OrElse parameters.ProcessedParameters(1) = "7" Then
                Dim vResult As Double = 0
                Dim vA As Double = 1
                Dim vB As Double = 1
                Double.TryParse(vvA, vA)
                Double.TryParse(vvB, vB)
                ' An operator outside 0 to 9 reports failure and sets no variables.
                Select Case parameters.ProcessedParameters(1)
                    Case "0"
                        vResult = vA + vB
                    Case "1"
                        vResult = vA - vB
                    Case "2"
                        vResult = vA * vB
                    Case "3"
                        ' This is ordinary double division, so a zero divisor yields infinity or
                        ' NaN rather than an exception.
                        vResult = vA / vB
                    Case "4"
                        ' Integer division first rounds both operands to Long using banker's
                        ' rounding. For example, 7.5 \ 2 becomes 8 \ 2, which gives 4.
                        vResult = CLng(vA) \ CLng(vB)
                    Case "5"
                        vResult = vA Mod vB
                    Case "6"
                        vResult = vA ^ vB
                    Case "7"
                        vResult = Math.Abs(vA)
                    Case "8"
                        vResult = Math.Max(vA, vB)
                    Case "9"
                        vResult = Math.Min(vA, vB)
                    Case Else
                        Return ScriptFunctionResult.CreateFailureResult(String.Format("`{0}` is not a valid operator", parameters.ProcessedParameters(1)))
                End Select
                ' ToString uses the current culture, so the stored text may use a comma as the
                ' decimal separator.
                scriptInstance.SetInternalVariableValue("%mathresult%", vResult.ToString())
                If parameters.ProcessedParameters(3).Length > 0 Then
                    Dim vVarName As String = ScriptUtilities.ConvertToScriptVariableName(parameters.ProcessedParameters(3))
                    scriptInstance.SetScriptVariableValue(vVarName, vResult.ToString(), host)
                End If
                Return ScriptFunctionResult.CreateSuccessResult(True)
            End If
        End If
        ' Reached when A is not numeric, or when B is not numeric and the code is not 7.
        Return ScriptFunctionResult.CreateFailureResult(String.Format("Either `{0}` or `{1}` is not numeric", vvA, vvB))
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                       ByVal scriptInstance As IScriptInstance,
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "ValueOne", "Operator", "ValueTwo", "Variable")
    End Function

    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                 ByVal scriptInstance As IScriptInstance,
                                                 ByVal scriptParameters As ScriptParameters)
        scriptParameters.DoStandardConversion(scriptInstance, 4)
    End Sub
End Class
