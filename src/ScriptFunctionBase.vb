''' <summary>
''' Defines an abstract base for numbered script functions, and keeps a shared registry that maps
''' each function identifier to one registered instance. A subclass passes its identifier to the
''' constructor, may set the override flag, and then calls RegisterScriptFunctionInstance so that
''' GetScriptFunction can find it. ExecuteScriptFunction reports its outcome as a
''' ScriptFunctionResult, built through that class's factory methods. A result can be written to a
''' versioned, pipe-delimited string and read back from one.
''' </summary>
<CLSCompliant(True)> _
Public MustInherit Class ScriptFunctionBase
  Public Sub New(functionIdentifier As Integer)
    _functionId = functionIdentifier
  End Sub

  Private _functionId As Integer
  ''' <summary>
  ''' Subclasses set this before registering. It is read only at registration, where True lets this
  ''' instance replace one already holding the same identifier.
  ''' </summary>
  Protected myOverrideFunction As Boolean = False

  Public ReadOnly Property FunctionIdentifier As Integer
    Get
      Return Me._functionId
    End Get
  End Property

  Public ReadOnly Property IsOverrideFunction As Boolean
    Get
      Return Me.myOverrideFunction
    End Get
  End Property

  Public MustOverride Function ExecuteScriptFunction(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters, token As String) As ScriptFunctionResult

  Public MustOverride Function DescribeScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters) As String

  ''' <summary>
  ''' Registering a duplicate identifier without the override flag throws. With the flag, the
  ''' earlier instance is removed and this one takes its place.
  ''' </summary>
  Public Shared Sub RegisterScriptFunctionInstance(sfb As ScriptFunctionBase)
    '  Check if already registered
    If FunctionDictionary.ContainsKey(sfb.FunctionIdentifier) Then
      If sfb.IsOverrideFunction Then
        FunctionDictionary.Remove(sfb.FunctionIdentifier)
      Else
        Throw New Exception("Function identifier already in use and override not specfied")
      End If
    End If
    FunctionDictionary.Add(sfb.FunctionIdentifier, sfb)
  End Sub

  ''' <summary>
  ''' Shared by every subclass and instance, so each identifier maps to one instance across the
  ''' whole program.
  ''' </summary>
  Private Shared FunctionDictionary As New Dictionary(Of Integer, ScriptFunctionBase)

  ''' <summary>
  ''' Returns Nothing for an identifier that has not been registered, so callers must check before
  ''' use.
  ''' </summary>
  Public Shared Function GetScriptFunction(functionId As Integer) As ScriptFunctionBase
    If FunctionDictionary.ContainsKey(functionId) Then
      Return FunctionDictionary(functionId)
    Else
      Return Nothing
    End If
  End Function

  Public Shared ReadOnly Property NumberFunctions As Integer
    Get
      Return FunctionDictionary.Count
    End Get
  End Property

  ' Allows optionally overriding the standard parameter processing method, by passing in both the script and function parameters
  Public Overridable Sub ProcessScriptParameters(host As IScriptProcessingUnitHost, scriptInstance As IScriptInstance, scriptParameters As ScriptParameters)

    ' Subclasses override this to replace the default conversion that ScriptParameters performs.
    scriptParameters.DoStandardConversion(scriptInstance, 5)
  End Sub

  ' Return an acceptable version of the value string
  ' -- the parameter length can be a multiplier of the default
  Public Function LimitDescriptionText(originalString As String, Optional lengthMultiplier As Integer = 1) As String
    Const MaximumLength As Integer = 30

    Dim TargetLength As Integer = MaximumLength

    ' Multipliers outside 2 to 5, including 0 and negative values, fall back to 30 characters. For
    ' example, 3 gives 90 and 6 gives 30.
    If (lengthMultiplier > 1) AndAlso (lengthMultiplier <= 5) Then
      TargetLength *= lengthMultiplier
    End If

    ' With a target of 90, a 90-character string is returned unchanged. A 91-character string
    ' becomes its first 90 characters, wrapped in quotes and followed by "...".
    If originalString.Length < (TargetLength + 1) Then
      Return originalString
    Else
      Return String.Format("'{0}...'", originalString.Substring(0, TargetLength))
    End If
  End Function

  Public Function StandardDescribeParameters(sp As ScriptParameters, ParamArray ParameterNames() As String) As String
    ' Produces a standard description of the parameters for this script function
    Dim sb As New Text.StringBuilder
    Dim ParamNum As Integer = 1

    Dim CountMultiplier As Integer = 1

    ' Fewer parameters get longer value text: one name allows 90 characters, two allow 60, and any
    ' other count allows 30.
    Select Case ParameterNames.Length
      Case 1
        CountMultiplier = 3

      Case 2
        CountMultiplier = 2

    End Select

    For Each ParmName In ParameterNames
      ' An empty name skips its text, but ParamNum still advances. The P numbers and the
      ' ProcessedParameters index therefore stay tied to each name's position.
      If ParmName.Length > 0 Then
        If ParamNum > 1 Then sb.Append("   ")
        sb.Append(String.Format("{0} (P{1}): {2}", ParmName, ParamNum, LimitDescriptionText(sp.ProcessedParameters(ParamNum - 1), CountMultiplier)))
      End If

      ParamNum += 1
    Next

    Return sb.ToString
  End Function

End Class

Public Class ScriptFunctionResult

  ''' <summary>
  ''' A new result that never has ResultCode set reads as StepFailed, because that member has the
  ''' value 0.
  ''' </summary>
  Public Enum ResultCodes As Integer
    StepFailed = 0
    StepSucceeded = 1
    StepProcessing = 2
    StepCallingScript = 3
  End Enum

  Public Property ResultCode As ResultCodes

  Public Property ResultData As String

  Public Property ResultIdentier As String

  Public Property FailStepOnProblem As Boolean

  Public Property AdvanceScript As Boolean

  ''' <summary>
  ''' Only this factory sets AdvanceScript, which defaults to True. The other factories leave it
  ''' False.
  ''' </summary>
  Public Shared Function CreateSuccessResult(Optional doAdvance As Boolean = True) As ScriptFunctionResult
    Return New ScriptFunctionResult() With {.ResultCode = ResultCodes.StepSucceeded, .AdvanceScript = doAdvance}
  End Function

  Public Shared Function CreateFailureResult(reason As String) As ScriptFunctionResult
    Return New ScriptFunctionResult() With {.ResultCode = ResultCodes.StepFailed, .ResultData = reason}
  End Function

  Public Shared Function CreateStillProcessingResult(token As String) As ScriptFunctionResult
    Return New ScriptFunctionResult() With {.ResultCode = ResultCodes.StepProcessing, .ResultData = token}
  End Function

  ''' <summary>
  ''' ResultIdentier carries the script to call, and ResultData carries the token.
  ''' </summary>
  Public Shared Function CreateCallScriptResult(scriptId As String, Optional token As String = "", Optional failStepOnFailedLoad As Boolean = False) As ScriptFunctionResult
    Return New ScriptFunctionResult() With {.ResultCode = ResultCodes.StepCallingScript, .ResultIdentier = scriptId, .ResultData = token, .FailStepOnProblem = failStepOnFailedLoad}
  End Function

  Public Function PipeSerialize() As String
    ' The leading "1" is the version tag that PipeDeserialize checks. Booleans are written as True
    ' or False, which CBool reads back.
    Return String.Format("1|{0}|{1}|{2}|{3}|{4}", CInt(Me.ResultCode), StringUtilities.EvvaLinStringEncode(Me.ResultIdentier), StringUtilities.EvvaLinStringEncode(Me.ResultData), Me.FailStepOnProblem, Me.AdvanceScript)
  End Function

  ''' <summary>
  ''' Unknown version tags and version-1 strings with fewer than five fields leave this object
  ''' unchanged, without error. AdvanceScript is the optional sixth field.
  ''' </summary>
  Public Sub PipeDeserialize(serializedString As String)
    ' An empty string still splits into one empty field, so Fields(0) always exists and matches no
    ' version.
    Dim Fields() As String = serializedString.Split("|"c)

    Select Case Fields(0)
      Case "1"
        If Fields.Length >= 5 Then
          ' A non-numeric code field makes CInt throw. This can happen after some fields are
          ' already assigned, leaving the object partly updated.
          Me.ResultCode = CType(CInt(Fields(1)), ResultCodes)
          Me.ResultIdentier = StringUtilities.EvvaLinStringDecode(Fields(2))
          Me.ResultData = StringUtilities.EvvaLinStringDecode(Fields(3))
          Me.FailStepOnProblem = CBool(Fields(4))
          If Fields.Length >= 6 Then Me.AdvanceScript = CBool(Fields(5))
        End If

    End Select
  End Sub

End Class
