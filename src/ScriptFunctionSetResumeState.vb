''' <summary>
''' Sets the internal "%scriptresumestate" variable to 0, 1 or 2, chosen by the single parameter,
''' and option 1 also takes a snapshot of the script instance. ProcessScriptParameters converts that
''' one parameter, and ExecuteScriptFunction then reads it as text; any other value returns a
''' failure result naming the option.
''' </summary>
Public Class ScriptFunctionSetResumeState
    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.SetResumeState)

    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal parameters As ScriptParameters, ByVal token As String) As VelbeNor.ScriptFunctionResult
        ' The option is matched as exact text, so values such as "01" or " 1" fall to the failure
        ' branch.
        Dim result As String = parameters.ProcessedParameters(0)

        Select Case result
            Case "0"
                scriptInstance.SetInternalVariableValue("%scriptresumestate", 0)

            Case "1"
                scriptInstance.SetInternalVariableValue("%scriptresumestate", 1)
                ' The snapshot is taken after the variable is set, so it already holds state 1.
                scriptInstance.TakeSnapshot()
            Case "2"
                scriptInstance.SetInternalVariableValue("%scriptresumestate", 2)
            Case Else
                Return ScriptFunctionResult.CreateFailureResult(String.Format("Invalid Option: {0}", result))
        End Select
        Return ScriptFunctionResult.CreateSuccessResult(True)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Resume State")
    End Function

    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters)
        ' Only one parameter is converted, which is the single index that ExecuteScriptFunction
        ' reads.
        scriptParameters.DoStandardConversion(scriptInstance, 1)
    End Sub
End Class
