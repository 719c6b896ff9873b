''' <summary>
''' Performs a subroutine-style jump. It records the calling step's index on the instance's call
''' stack and then jumps to the label given as its single parameter. The matching ScriptReturn pops
''' that index and resumes at the step after it, so calls and returns pair up through that stack.
''' Any exception from the jump becomes a failure result carrying its message.
''' </summary>
Public Class ScriptFunctionScriptCall

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptCall)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost,
                                                    ByVal scriptInstance As IScriptInstance,
                                                    ByVal parameters As ScriptParameters,
                                                    ByVal token As String) As ScriptFunctionResult

        Dim vLabelName As String = parameters.ProcessedParameters(0)
        Dim vResult As Boolean = True

        ' The index is pushed before the jump, so the stored value is the calling step's own
        ' index. ScriptReturn adds one to it.
        scriptInstance.PushScriptCallStepIndex(scriptInstance.CurrentStepIndex)

        Try
            vResult = scriptInstance.JumpToLabel(vLabelName)
        Catch ex As Exception
            Return ScriptFunctionResult.CreateFailureResult(ex.Message)
        End Try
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
