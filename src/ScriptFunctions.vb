' Defines several script steps, each a ScriptFunctionBase subclass bound to a PackedScript
' function identifier through its base constructor. Each step describes its parameters by name,
' may convert a fixed number of them with DoStandardConversion, and reads them back by index from
' ProcessedParameters when executed. Execution reports through a ScriptFunctionResult and through
' the script instance's variables, where names wrapped in % are internal variables and names
' wrapped in @ are script variables. Two of the steps never read their parameters, so they
' describe none and convert none.
Imports System.Collections.Generic

''' <summary>
''' Unconditional If step: it ignores its parameters and always returns success.
''' </summary>
Public Class ScriptFunctionInitialIfTrue
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialIfTrue)
    End Sub

    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, parameters As ScriptParameters, token As String) As ScriptFunctionResult
        Return ScriptFunctionResult.CreateSuccessResult(True)
    End Function

    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return ""
    End Function

    Public Overrides Sub ProcessScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters)
        'do nothing
    End Sub

End Class

''' <summary>
''' Passes or fails an If step. Comparer is parsed as an integer: 0 tests that a variable named
''' ValueOne exists, 1 tests that it does not, and any value above 1 compares ValueOne with
''' ValueTwo.
''' </summary>
Public Class ScriptFunctionInitialIfVariableCheck 'An 'If' flag in a script.
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.InitialVariableCheck)
    End Sub

    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, parameters As ScriptParameters, token As String) As ScriptFunctionResult
        ' Any exception becomes a failure result carrying its message instead of propagating. This
        ' includes a non-numeric Comparer rejected by CInt and too few processed parameters.
        Try
            Dim v1 As String = parameters.ProcessedParameters(0)
            Dim comparer As String = parameters.ProcessedParameters(1)
            Dim v2 As String = parameters.ProcessedParameters(2)
            Dim legacyComparison As Boolean = False
            Dim result As Boolean = False
            ' For a comparison, ValueOne is first tried as a lowercased variable name, internal
            ' %name% before script @name@. For example, "Status" with %status% defined is replaced
            ' by that variable's value.
            If CInt(comparer) > 1 Then
                If scriptInstance.HasInternalVariable(String.Format("%{0}%", v1.ToLower)) Then
                    v1 = scriptInstance.GetInternalVariableValue(String.Format("%{0}%", v1.ToLower)).ToString
                ElseIf scriptInstance.HasScriptVariable(String.Format("@{0}@", v1.ToLower)) Then
                    v1 = scriptInstance.GetScriptVariableValue(String.Format("@{0}@", v1.ToLower)).ToString
                Else
                    ' When ValueOne names no variable, the legacy comparison is chosen unless the
                    ' value starts with "(" and has no "),(". For example, "(a,b)" keeps the newer
                    ' comparison, while "abc" and "(a),(b)" go to the legacy one.
                    If Not v1.StartsWith("(") OrElse v1.Contains("),(") Then 'there are no variables in a list
                        'not a variable
                        legacyComparison = True 'the if function was not passed a varible
                    End If
                End If

                ' The legacy routine takes Comparer as an integer, while the newer one takes the
                ' raw string.
                If legacyComparison Then
                    result = VelbeNor.PackedScript.LegacyDoComparison(v1, CInt(comparer), v2, False)
                Else
                    result = VelbeNor.PackedScript.DoComparison(v1, comparer, v2, False)
                End If
            ElseIf CInt(comparer) = 0 Then 'Exists
                ' Either kind of variable is enough here. No value substitution is done, so
                ' ValueTwo is never read.
                If scriptInstance.HasScriptVariable(String.Format("@{0}@", v1).ToLower) OrElse scriptInstance.HasInternalVariable(String.Format("%{0}%", v1).ToLower) Then
                    result = True
                End If
            ElseIf CInt(comparer) = 1 Then 'Does Not Exist
                If Not scriptInstance.HasScriptVariable(String.Format("@{0}@", v1).ToLower) AndAlso Not scriptInstance.HasInternalVariable(String.Format("%{0}%", v1).ToLower) Then
                    result = True
                End If
            End If
            ' A false condition and a caught exception both come back as failure results and
            ' differ only in their message.
            If result Then
                Return ScriptFunctionResult.CreateSuccessResult(True)
            Else
                Return ScriptFunctionResult.CreateFailureResult("Comparison failed")
            End If
        Catch ex As System.Exception
            Return ScriptFunctionResult.CreateFailureResult(ex.Message)
        End Try
    End Function

    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "ValueOne", "Comparer", "ValueTwo")
    End Function

    Public Overrides Sub ProcessScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters)
        ' Three parameters are converted, matching indices 0 to 2 read in ExecuteScriptFunction
        ' and the three names described.
        scriptParameters.DoStandardConversion(scriptInstance, 3)
    End Sub
End Class

Public Class ScriptFunctionLogMessage
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptLogMessage)
    End Sub

    ''' <summary>
    ''' There is no Try block, so a missing parameter throws to the caller instead of producing a
    ''' failure result.
    ''' </summary>
    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, parameters As ScriptParameters, token As String) As ScriptFunctionResult
        Dim v1 As String = parameters.ProcessedParameters(0)
        scriptInstance.AddScriptLogMessage(v1)
        Return ScriptFunctionResult.CreateSuccessResult(True)
    End Function

    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Message")
    End Function

    Public Overrides Sub ProcessScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters)
        scriptParameters.DoStandardConversion(scriptInstance, 1)
    End Sub
End Class

''' <summary>
''' On success, stores a generated password in %randompassword% and its length in
''' %randompasswordlength%. On failure, stores the reason in %randompassworderror% and sets the
''' length to 0.
''' </summary>
Public Class ScriptFunctionGenerateRandomPassword
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.GenerateRandomPassword)
    End Sub

    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "MinLength", "MaxLength", "MinSpecial", "MinNumerical", "MinUpper")
    End Function

    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters, token As String) As ScriptFunctionResult
        Try
            ' Only the two lengths are required. Each minimum count defaults to 1 when its
            ' parameter is not numeric; for example "8", "12", "", "2", "x" give MinSpecial 1,
            ' MinNumerical 2 and MinUpper 1.
            If IsNumeric(scriptParameters.ProcessedParameters(0)) AndAlso IsNumeric(scriptParameters.ProcessedParameters(1)) Then
                Dim minLength As Integer = CInt(scriptParameters.ProcessedParameters(0))
                Dim maxLength As Integer = CInt(scriptParameters.ProcessedParameters(1))
                Dim requireSpecial As Integer = 1
                Dim requireNumerical As Integer = 1
                Dim requireUpper As Integer = 1
                If IsNumeric(scriptParameters.ProcessedParameters(2)) Then requireSpecial = CInt(scriptParameters.ProcessedParameters(2))
                If IsNumeric(scriptParameters.ProcessedParameters(3)) Then requireNumerical = CInt(scriptParameters.ProcessedParameters(3))
                If IsNumeric(scriptParameters.ProcessedParameters(4)) Then requireUpper = CInt(scriptParameters.ProcessedParameters(4))

                ' Range checks on the lengths and counts are left to GenerateRandomPassword;
                ' anything it throws lands in the Catch below.
                Dim randomPassword As String = VelbeNor.StringUtilities.GenerateRandomPassword(minLength, maxLength, requireSpecial, requireNumerical, requireUpper)
                scriptInstance.SetInternalVariableValue("%randompassword%", randomPassword)
                scriptInstance.SetInternalVariableValue("%randompasswordlength%", randomPassword.Length)
                Return ScriptFunctionResult.CreateSuccessResult(True)
            Else
                scriptInstance.SetInternalVariableValue("%randompassworderror%", "Minimum length and maximum length must be numerical")
                scriptInstance.SetInternalVariableValue("%randompasswordlength%", 0)
            End If
        Catch ex As Exception
            ' %randompassword% is written only on the success path, so neither failure path clears
            ' it.
            scriptInstance.SetInternalVariableValue("%randompassworderror%", ex.Message)
            scriptInstance.SetInternalVariableValue("%randompasswordlength%", 0)
        End Try
        Return ScriptFunctionResult.CreateFailureResult("Generate random password failed - see %randompassworderror%")
    End Function
End Class

Public Class ScriptFunctionExitWithError
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptExitWithError)
    End Sub

    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, parameters As ScriptParameters, token As String) As ScriptFunctionResult
        scriptInstance.SetScriptVariableValue("@finishstatus@", "False", host)
        If scriptInstance.FailScript() Then
            Return ScriptFunctionResult.CreateSuccessResult(True)
        Else
            Return ScriptFunctionResult.CreateFailureResult("Script told to Exit")
        End If
    End Function

    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return ""
    End Function

    ''' <summary>
    ''' Left empty because the step reads no parameters.
    ''' </summary>
    Public Overrides Sub ProcessScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters)

    End Sub
End Class
