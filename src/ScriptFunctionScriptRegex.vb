' Runs a case-insensitive, single-line regular expression over an input string and keeps one piece
' of matched text. That text is the first capture group if the pattern defines any group, and
' otherwise the whole match. It goes into the internal %regexresult% variable and also into a
' script variable when the third parameter names one. A failed match stores an empty string but
' still returns success.
Imports System.Text.RegularExpressions

Public Class ScriptFunctionScriptRegex

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptRegex)
    End Sub

    Public Overrides Function _
        ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance,
                              ByVal parameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult

        Dim vInputValue As String = parameters.ProcessedParameters(0)
        Dim vPattern As String = parameters.ProcessedParameters(1)
        Dim vOutputVariableName As String = parameters.ProcessedParameters(2)
        Dim vMatchString As String = String.Empty

        Try
            ' Both the input and the pattern must be non-empty. Otherwise nothing is written and a
            ' failure result is returned.
            If vInputValue.Length > 0 And vPattern.Length > 0 Then
                ' The ten-second timeout bounds patterns that backtrack heavily. Singleline lets
                ' "." match line breaks.
                Dim vRegex As Regex = New Regex(vPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline,
                                                TimeSpan.FromSeconds(10))
                Dim vMatch As Match = vRegex.Match(vInputValue)
                If vMatch.Success Then
                    ' Groups.Count includes group 0, the whole match, so it exceeds 1 only when
                    ' the pattern defines a group. For example, "id=(\d+)" on "ID=42" yields "42".
                    If vMatch.Groups.Count > 1 Then
                        vMatchString = vMatch.Groups(1).Value
                    Else
                        vMatchString = vMatch.Value
                    End If
                End If

                scriptInstance.SetInternalVariableValue("%regexresult%", vMatchString)
                If vOutputVariableName <> "" Then
                    vOutputVariableName = ScriptUtilities.ConvertToScriptVariableName(vOutputVariableName)
                    scriptInstance.SetScriptVariableValue(vOutputVariableName, vMatchString, host)
                End If

                Return ScriptFunctionResult.CreateSuccessResult(True)
            Else
                Return ScriptFunctionResult.CreateFailureResult("Invalid parameters for script regex")
            End If

        Catch ex As RegexMatchTimeoutException
            scriptInstance.SetInternalVariableValue("%regexresult%", "ERR:Script RegEx Function timed out.")
            Return ScriptFunctionResult.CreateFailureResult("ERR:Script RegEx Function timed out.")
        End Try
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                       ByVal scriptInstance As IScriptInstance,
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "String", "Pattern", "Variable")
    End Function

    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                 ByVal scriptInstance As IScriptInstance,
                                                 ByVal scriptParameters As ScriptParameters)
        scriptParameters.DoStandardConversion(scriptInstance, 3)
    End Sub
End Class
