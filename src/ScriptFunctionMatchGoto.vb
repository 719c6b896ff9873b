''' <summary>
''' Picks a jump target by looking up a trimmed input value in a definition string of
''' "(value,:label)" pairs, which may end with a "(:label)" default, and then either jumps to that
''' label or ends the script. ExecuteScriptFunction reads the two converted parameters and asks
''' GetMatchGotoLabel for a label. It treats an empty answer as having no target. Any error while
''' parsing the definition is logged through the host and also becomes an empty answer, so a bad
''' definition finishes the script rather than failing the step.
''' </summary>
Public Class ScriptFunctionMatchGoto

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.MatchGoto)
    End Sub

    ''' <summary>
    ''' Returns the label text with its leading colon. It returns String.Empty when the definition
    ''' is empty, when nothing matches and there is no default, or when parsing throws.
    ''' </summary>
    Private Function GetMatchGotoLabel(ByVal host As IScriptProcessingUnitHost, ByVal argInputValue As String,
                                       ByVal argMatchGotoDefinitionString As String) As String
        ' Returns the name of the label to go to
        Try
            ' First, the simple case
            If argMatchGotoDefinitionString.Length > 0 Then
                Dim vMatchGotoTestValues As New Dictionary(Of String, String)
                Dim vRegEx As New System.Text.RegularExpressions.Regex(
                    "\([a-zA-Z_@#\-0-9 ]+,:[a-zA-Z_@#\-0-9 ]+\)")
                Dim vStartIndex As Integer = 0
                ' Each pair match is split at its first comma, so "(a,:L1)" gives the key "a" and
                ' the label ":L1". Keys are case-sensitive and are not trimmed. A repeated key
                ' makes Add throw, and the catch below turns that into an empty result.
                For Each vCurMatch As System.Text.RegularExpressions.Match In vRegEx.Matches(argMatchGotoDefinitionString)
                    Dim vCommaIdx As Integer = vCurMatch.Value.IndexOf(","c)
                    vMatchGotoTestValues.Add(vCurMatch.Value.Substring(1, vCommaIdx - 1),
                                             vCurMatch.Value.Substring(vCommaIdx + 1, vCurMatch.Length - vCommaIdx - 2))
                    ' The total length of all pair matches is kept so the default can be looked
                    ' for in the text after them. For "(1,:one)(2,:two)(:other)" the total is 16,
                    ' which leaves "(:other)".
                    vStartIndex += vCurMatch.Length
                Next
                If vStartIndex < argMatchGotoDefinitionString.Length Then
                    Dim vTestString2 As String = argMatchGotoDefinitionString.Substring(vStartIndex)
                    vRegEx = New System.Text.RegularExpressions.Regex("\(:[a-zA-Z_@#\-0-9 ]+\)")
                    Dim vMatch2 As System.Text.RegularExpressions.Match = vRegEx.Match(vTestString2)
                    ' The default is stored under a sentinel key that the pair pattern cannot
                    ' produce, because "!" is outside its character class.
                    If vMatch2.Success Then _
                        vMatchGotoTestValues.Add("!!!Default!!!", vMatch2.Value.Substring(1, vMatch2.Length - 2))
                End If
                ' Only the input is trimmed. Input " 2 " finds the key "2" and returns ":two",
                ' while input "3" falls through to the default ":other".
                If vMatchGotoTestValues.ContainsKey(argInputValue.Trim) Then
                    Return vMatchGotoTestValues.Item(argInputValue.Trim)
                ElseIf vMatchGotoTestValues.ContainsKey("!!!Default!!!") Then
                    Return vMatchGotoTestValues.Item("!!!Default!!!")
                Else
                    ' no match here. return nothing
                    Return String.Empty
                End If
            End If
        Catch ex As Exception
            host.LogErrorMessage("Script Function MatchGoto Error: " & ex.Message)
        End Try
        Return String.Empty
    End Function

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost,
                                                    ByVal scriptInstance As IScriptInstance,
                                                    ByVal parameters As ScriptParameters,
                                                    ByVal token As String) As ScriptFunctionResult

        Dim vResult As Boolean = True
        Try
            Dim vInputValue As String = parameters.ProcessedParameters(0)
            Dim vMatchGotoDefinitionString As String = parameters.ProcessedParameters(1)
            Dim vMatchedLabel As String = GetMatchGotoLabel(host, vInputValue, vMatchGotoDefinitionString)
            ' An empty label means there was no match and no default, so the script is marked
            ' finished instead of jumping.
            If vMatchedLabel.Length > 0 Then
                vResult = scriptInstance.JumpToLabel(vMatchedLabel)
            Else
                vResult = scriptInstance.MarkScriptAsFinished()
            End If
        Catch ex As Exception
            Return ScriptFunctionResult.CreateFailureResult(ex.Message)
        End Try
        Return ScriptFunctionResult.CreateSuccessResult(vResult)
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                       ByVal scriptInstance As IScriptInstance,
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Value", "Match")
    End Function

    Public Overrides Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                 ByVal scriptInstance As IScriptInstance,
                                                 ByVal scriptParameters As ScriptParameters)

        scriptParameters.DoStandardConversion(scriptInstance, 2)

    End Sub
End Class
