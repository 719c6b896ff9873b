Imports VelbeNor.Hosts

' Builds scripts in code and runs them on a ScriptProcessingUnit with the host stand-in.
Friend Module ScriptKit

    ''' <summary>
    ''' Each section constant is cast from PackedScript.FunctionTypes, so tests can put it first in
    ''' an S array.
    ''' </summary>
    Friend Const IfStep As Integer = PackedScript.FunctionTypes.InitialCheck
    Friend Const ThenStep As Integer = PackedScript.FunctionTypes.ThenSection
    Friend Const ElseStep As Integer = PackedScript.FunctionTypes.ElseSection

    ''' <summary>
    ''' InitializeScriptDataSet runs before any AddScriptStep, and each script gets a fresh guid, so
    ''' two scripts from this helper never share one.
    ''' </summary>
    Friend Function NewScript(id As Integer, ParamArray steps As Object()()) As PackedScript
        Dim ps As New PackedScript With {.ScriptId = id, .ScriptName = "Script " & id}
        ps.InitializeScriptDataSet()
        ps.ModifyScriptGuid(Guid.NewGuid().ToString())
        For Each stp In steps
            ' Positions 2 to 6 of a step array become P1 to P5, each left empty when missing, and
            ' position 7 is the Continue flag; the OsLimit argument is always 0 here.
            Dim p = Enumerable.Range(0, 5).Select(Function(i) If(stp.Length > i + 2, CStr(stp(i + 2)), "")).ToArray()
            ps.AddScriptStep(CInt(stp(0)), CInt(stp(1)), p(0), p(1), p(2), p(3), p(4), 0, If(stp.Length > 7, CInt(stp(7)), 0), 0)
        Next
        Return ps
    End Function

    ''' <summary>One step: section, function id, then up to five parameters and the Continue flag.</summary>
    Friend Function S(ParamArray values() As Object) As Object()
        Return values
    End Function

    ''' <summary>
    ''' Polls every 20 ms and returns False at the deadline instead of throwing, so callers assert
    ''' the result or keep it for later.
    ''' </summary>
    Friend Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = DateTime.UtcNow.AddSeconds(seconds)
        While Not cond()
            If DateTime.UtcNow > until Then Return False
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    Friend Function Start(host As ScriptHost, ps As PackedScript, ByRef unit As ScriptProcessingUnit, Optional vars As Dictionary(Of String, String) = Nothing, Optional setup As Action(Of ScriptInstance) = Nothing) As ScriptInstance
        ' The unit comes back ByRef, so calls that pass the same variable add their scripts to one
        ' unit; when a unit is passed in, the host argument is not used.
        If unit Is Nothing Then unit = New ScriptProcessingUnit(host)
        ' After the first unit, which fills the registry from VelbeNor only when it is empty.
        ScriptFunctionBase.RegisterScriptFunctionInstance(New CallSubscriptStep())
        ScriptFunctionBase.RegisterScriptFunctionInstance(New ThrowingStep())
        Dim si As New ScriptInstance(ps)
        ' Variables and setup are applied before the instance reaches the unit, so they are in
        ' place before its first step runs.
        If vars IsNot Nothing Then si.SetVariables(vars)
        If setup IsNot Nothing Then setup(si)
        unit.AddScriptInstance(si)
        Return si
    End Function

    Friend Function Run(ps As PackedScript, Optional vars As Dictionary(Of String, String) = Nothing, Optional host As ScriptHost = Nothing) As ScriptInstance
        Dim unit As ScriptProcessingUnit = Nothing
        Dim si = Start(If(host, New ScriptHost()), ps, unit, vars)
        ' The Finally resets the unit even when the wait fails, and the failure message carries
        ' the script log.
        Try
            Assert.True(WaitFor(Function() si.IsFinished), "script did not finish: " & si.ScriptLog)
        Finally
            unit.ResetKeepRunningFlag()
        End Try
        Return si
    End Function

    Friend Function Var(si As ScriptInstance, name As String) As String
        ' Names starting with % are read from the internal variables, and any other name from the
        ' script variables.
        Return If(name.StartsWith("%"), si.GetInternalVariableValue(name), si.GetScriptVariableValue(name)).ToString()
    End Function

End Module

''' <summary>Test-only step 9001: calls the script whose id is P1, as a host's own function would.</summary>
Public Class CallSubscriptStep
    Inherits ScriptFunctionBase
    Public Sub New()
        MyBase.New(9001)
        myOverrideFunction = True
    End Sub
    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters, token As String) As ScriptFunctionResult
        ' The first processed parameter becomes the id of the script to call, which lets
        ' SubscriptSharesVariablesAndReturns call an id the host lacks.
        Return ScriptFunctionResult.CreateCallScriptResult(scriptParameters.ProcessedParameters(0))
    End Function
    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return ""
    End Function
End Class

''' <summary>Test-only step 9002: throws while its parameters are read, outside the step's own Try.</summary>
Public Class ThrowingStep
    Inherits ScriptFunctionBase
    Public Sub New()
        MyBase.New(9002)
        myOverrideFunction = True
    End Sub
    Public Overrides Sub ProcessScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters)
        ' The exception leaves the step, and its message becomes the instance's state message and
        ' also appears in the host log.
        Throw New InvalidOperationException("bad parameters")
    End Sub
    Public Overrides Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters, token As String) As ScriptFunctionResult
        Return ScriptFunctionResult.CreateSuccessResult()
    End Function
    Public Overrides Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String
        Return ""
    End Function
End Class
