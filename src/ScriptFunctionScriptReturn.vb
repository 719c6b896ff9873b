''' <summary>
''' Ends a subroutine entered through ScriptCall. It pops the most recently recorded step index and
''' sets the next step to the one after it, so a call at step 4 resumes at step 5. A popped value of
''' -1 leaves the next step unchanged, and the step succeeds either way. It takes no parameters, so
''' its description is empty and parameter processing does nothing.
''' </summary>
Public Class ScriptFunctionScriptReturn

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptReturn)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal parameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim vReturnStepIndex As Integer = scriptInstance.PopScriptCallStepIndex()
        If vReturnStepIndex <> -1 Then
            scriptInstance.NextStepIndex = vReturnStepIndex + 1
        End If
        Return ScriptFunctionResult.CreateSuccessResult(True)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return ""
    End Function

    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters)

    End Sub
End Class
