''' <summary>
''' Jumps unconditionally to the label in its single converted parameter. It reports the jump's
''' Boolean outcome as the success value, and any exception from the jump becomes a failure result
''' with its message. Unlike ScriptCall, it pushes nothing on the call stack, so a later
''' ScriptReturn resumes after whatever call was last recorded rather than after this step.
''' </summary>
Public Class ScriptFunctionScriptGoto

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptGoto)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost,
                                                    ByVal scriptInstance As IScriptInstance,
                                                    ByVal parameters As ScriptParameters,
                                                    ByVal token As String) As ScriptFunctionResult

        Dim vLabelName As String = parameters.ProcessedParameters(0)
        Dim vResult As Boolean = True

        Try
            vResult = scriptInstance.JumpToLabel(vLabelName)
        Catch ex As Exception
            Return ScriptFunctionResult.CreateFailureResult(ex.Message)
        End Try
        ' A False from JumpToLabel is still returned inside a success result. Only an exception
        ' produces a failure result.
        Return ScriptFunctionResult.CreateSuccessResult(vResult)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                       ByVal scriptInstance As IScriptInstance,
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Jump")
    End Function

    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                 ByVal scriptInstance As IScriptInstance,
                                                 ByVal scriptParameters As ScriptParameters)
        scriptParameters.DoStandardConversion(scriptInstance, 1)
    End Sub
End Class
