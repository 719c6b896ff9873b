''' <summary>
''' Pauses a script for a number of seconds without blocking the caller. It starts a background
''' thread that counts down and returns a still-processing result at once. The thread later reports
''' back through IndicateAynchronousStepFinished, with a success result when the count reaches zero.
''' SleepInformation carries the instance and the remaining seconds to that thread.
''' </summary>
Public Class ScriptFunctionScriptSleep

    Inherits ScriptFunctionBase

    Private Class SleepInformation
        Public Property Instance As IScriptInstance
        Public Property SecondsToWait As Integer
    End Class

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptSleep)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal parameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult
        Dim vSleepTimeInSeconds As Integer
        ' A non-empty token carries the seconds left over from an earlier still-processing result,
        ' and it takes priority over the parameter. CInt throws on non-numeric text, and that
        ' exception is not caught here.
        If String.IsNullOrEmpty(token) Then
            vSleepTimeInSeconds = CInt(parameters.ProcessedParameters(0))
        Else
            vSleepTimeInSeconds = CInt(token)
        End If
        ' Zero or negative seconds only yield the thread's time slice and then succeed at once.
        If vSleepTimeInSeconds <= 0 Then
            Threading.Thread.Sleep(0)
            Return ScriptFunctionResult.CreateSuccessResult(True)
        Else

            Dim vSleepProps As New SleepInformation
            vSleepProps.Instance = scriptInstance
            vSleepProps.SecondsToWait = vSleepTimeInSeconds
            Dim vSleepThread As New Threading.Thread(AddressOf WaitLoop)
            vSleepThread.Priority = Threading.ThreadPriority.BelowNormal
            vSleepThread.IsBackground = True
            vSleepThread.Start(vSleepProps)
            Return ScriptFunctionResult.CreateStillProcessingResult(vSleepTimeInSeconds.ToString())
        End If
    End Function

    Private Sub WaitLoop(ByVal o As Object)
        Dim vSleep As SleepInformation = DirectCast(o, SleepInformation)
        Do While vSleep.SecondsToWait > 0
            Threading.Thread.Sleep(1000)
            vSleep.SecondsToWait -= 1
            ' Shutdown is checked once per second, after the decrement. A 3-second sleep stopped
            ' during its first second reports "2" as still processing and returns without sending
            ' the success result.
            If vSleep.Instance.ShutdownInEffect Then
                vSleep.Instance.IndicateAynchronousStepFinished(
                    ScriptFunctionResult.CreateStillProcessingResult(vSleep.SecondsToWait.ToString()))
                Exit Sub
            End If
        Loop
        vSleep.Instance.IndicateAynchronousStepFinished(ScriptFunctionResult.CreateSuccessResult(True))
    End Sub

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                       ByVal scriptInstance As IScriptInstance,
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Seconds")
    End Function

End Class
