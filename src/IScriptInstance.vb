''' <summary>
''' Holds the running state of one script: its identifiers, current and next step indexes, a stack
''' of call step indexes and a stack of script stack objects. It keeps two separate variable stores,
''' internal and script, and each can be read, written, listed, checked and exchanged as a
''' Hashtable. Setting or importing script variables also takes the processing-unit host, which the
''' internal store does not. Flow control runs through label lookup, jumps, completion signals for
''' long and asynchronous steps, and finish or fail calls. It also carries target computer details,
''' licensing and shutdown flags, startup values, a time recorder, debugging information and
''' snapshots.
''' </summary>
Public Interface IScriptInstance
#Region "Properties"
    Property CurrentToken As String
    ReadOnly Property CurrentScriptId As Integer
    ReadOnly Property CurrentFunctionId As Integer
    ReadOnly Property LoggingScriptId As Integer
    ReadOnly Property MasterScriptGuid As Guid
    Property ScriptTheadId As Integer
    Property CurrentScriptGuid As Guid
    Property CurrentStepIndex As Integer
    Property NextStepIndex As Integer

    Sub PushScriptCallStepIndex(stepIndex As Integer)

    Function PopScriptCallStepIndex() As Integer

    Property CurrentFunctionType As PackedScript.FunctionTypes

    ' Variable
    Function GetInternalVariableValue(variableName As String) As Object


    Function GetScriptVariableValue(variableName As String) As Object

    Sub SetInternalVariableValue(variableName As String, value As Object)

    Sub SetScriptVariableValue(variableName As String, value As Object, host As IScriptProcessingUnitHost)

    Function GetAllInternalVariableNames() As List(Of String)

    Function GetAllScriptVariableNames() As List(Of String)

    Function HasInternalVariable(variableName As String) As Boolean

    Function HasScriptVariable(variableName As String) As Boolean

    Function GetInternalVariablesAsHashtable() As Hashtable

    Function GetScriptVariablesAsHashtable() As Hashtable

    Sub ImportInternalVariables(h As Hashtable)

    Sub ImportScriptVariables(h As Hashtable, host As IScriptProcessingUnitHost)

    ' Script Operations
    Function MarkScriptAsFinished() As Boolean
    Function FailScript() As Boolean

    Function FindLabelIndex(label As String) As Integer
    Function DoVariableReplacements(orignalString As String) As String

    ' Debugging and Logging
    Sub AddScriptLogMessage(message As String)

    ' Flow Control
    Sub IndicateLongProcessFinished()

    Sub IndicateAynchronousStepFinished(result As ScriptFunctionResult)
    Function JumpToLabel(jumpInformation As String) As Boolean

    Function CanSubscriptBeCalled() As Boolean
    ' Proper Methods for Subscripts that will be Called
    ReadOnly Property TargetComputerId As String

    ReadOnly Property TargetLocationId As String

    ReadOnly Property TargetClientId As String

    ReadOnly Property IsTargetOs64Bit As Boolean

    Property TargetOs As String

    ReadOnly Property TargetComputerPassword As String

    Property IsLicensed As Boolean

    Property IsComputerScript As Boolean

    Property TimeRecorder As ITimeRecorder

    ' Shutdown Related
    Property ShutdownInEffect As Boolean
    ''' <summary>
    ''' Indicates whether the script being processed can be resumed, meaning it has finished at least one command/step
    ''' </summary>
    ReadOnly Property CanBeResumed As Boolean

    Sub TakeSnapshot()
    ' Startup Properties
    Property StartupComputerId As Integer

    Property StartupClientId As Integer

    Property StartupIsMasterScript As Integer

    Property StartupIsComputerScript As Integer

    Property StartupParams As String
    Property StartupPendingScriptId As Integer

    Property StartupScriptId As Integer

    Property DebuggingInformation As ScriptDebuggingInformation

    ReadOnly Property ScriptStackCount As Integer
    Property ScriptInstanceID As Integer

    Sub PushScriptStackObject(so As ScriptStackObject)

    Function PeekScriptStack() As ScriptStackObject

    Function PopScriptStack() As ScriptStackObject

#End Region
End Interface
