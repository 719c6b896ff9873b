Public Class ScriptFunctionVariableCheck
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.VariableCheck)

    End Sub

    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, parameters As ScriptParameters, token As String) As ScriptFunctionResult
        Dim sourceValue As String
        Dim comparer As String
        Dim checkValue As String
        Dim labelName As String
        Try
            sourceValue = parameters.ProcessedParameters(0)
            comparer = parameters.ProcessedParameters(1)
            checkValue = parameters.ProcessedParameters(2)
            labelName = parameters.ProcessedParameters(3)
            Dim legacyCheck As Boolean = False
            Dim isMatch As Boolean = False
            Dim res As Boolean = True



            ' CInt throws on a comparer that is not numeric, and the Catch below turns that into a
            ' failure result.
            If CInt(comparer) > 1 Then

                ' Internal variables are checked before script variables, so a name held in both
                ' resolves to the internal value.
                If scriptInstance.HasInternalVariable($"%{sourceValue.ToLower}%") Then
                    sourceValue = scriptInstance.GetInternalVariableValue($"%{sourceValue.ToLower}%").ToString
                ElseIf scriptInstance.HasScriptVariable($"@{sourceValue.ToLower}@") Then
                    sourceValue = scriptInstance.GetScriptVariableValue($"@{sourceValue.ToLower}@").ToString
                Else
                    ' A literal value uses the legacy comparison unless it starts with "(" and has
                    ' no "),(", so "(a)" goes to DoComparison while "abc" and "(a),(b)" go to
                    ' LegacyDoComparison.
                    If Not sourceValue.StartsWith("(") OrElse sourceValue.Contains("),(") Then legacyCheck = True
                End If
                If legacyCheck Then
                    isMatch = PackedScript.LegacyDoComparison(sourceValue, CInt(comparer), checkValue, False)
                Else
                    ' DoComparison takes the comparer as text, while the legacy path takes its
                    ' integer form.
                    isMatch = PackedScript.DoComparison(sourceValue, comparer, checkValue, False)
                End If

            Else
                If CInt(comparer) = 0 Then
                    ' Code 0 matches if either kind of variable exists. A negative code matches
                    ' neither branch, so no jump happens.
                    If scriptInstance.HasScriptVariable($"@{sourceValue}@".ToLower) OrElse scriptInstance.HasInternalVariable($"%{sourceValue}%".ToLower) Then
                        isMatch = True
                    End If
                ElseIf CInt(comparer) = 1 Then
                    If Not scriptInstance.HasScriptVariable($"@{sourceValue}@".ToLower) AndAlso Not scriptInstance.HasInternalVariable($"%{sourceValue}%".ToLower) Then
                        isMatch = True
                    End If
                End If

            End If

            If isMatch Then
                ' On a match the result carries JumpToLabel's outcome, and without a match it
                ' stays True.
                res = scriptInstance.JumpToLabel(labelName)
            End If
            Return ScriptFunctionResult.CreateSuccessResult(res)
        Catch ex As Exception
            Return ScriptFunctionResult.CreateFailureResult(ex.Message)
        End Try

    End Function

    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Value", "Comparer", "To", "Jump")
    End Function
End Class
