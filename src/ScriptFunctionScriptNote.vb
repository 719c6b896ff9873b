''' <summary>
''' Holds a note in the script. Running it does nothing and always succeeds. The note parameter is
''' converted but never read here.
''' </summary>
Public Class ScriptFunctionScriptNote

    Inherits ScriptFunctionBase

    Public Sub New()
        ' The ScriptNote identifier is handed to the base constructor, so every instance carries
        ' that identifier.
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptNote)
    End Sub

    ''' <summary>
    ''' None of host, scriptInstance, parameters or token is consulted, so the result never depends
    ''' on the note's content or on script state.
    ''' </summary>
    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, 
                                                    ByVal scriptInstance As IScriptInstance, 
                                                    ByVal parameters As ScriptParameters, 
                                                    ByVal token As String) As ScriptFunctionResult

        Return ScriptFunctionResult.CreateSuccessResult(True)
    End Function

    ''' <summary>
    ''' The description comes from the shared base helper, with the parameter text labelled "Note".
    ''' </summary>
    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, 
                                                       ByVal scriptInstance As IScriptInstance, 
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Note")
    End Function

    ''' <summary>
    ''' Conversion is left entirely to the parameters object's standard routine, which gets the
    ''' script instance and the literal 1.
    ''' </summary>
    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost, 
                                                 ByVal scriptInstance As IScriptInstance, 
                                                 ByVal scriptParameters As ScriptParameters)
        scriptParameters.DoStandardConversion(scriptInstance, 1)
    End Sub
End Class
