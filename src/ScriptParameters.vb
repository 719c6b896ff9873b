''' <summary>
''' Holds one step's parameters in two parallel lists. Index 0 is ParamOne, 1 is ParamTwo, and so
''' on; the lists only line up if that order is kept.
''' </summary>
Public Class ScriptParameters

  ''' <summary>
  ''' Holds the script steps parameters, "raw" as is, including all variable name(s) in the string, without having
  ''' had conversions done. Each parameter should be stored in the corresponding index i.e. OriginalParameters(0) = CurrentStepInformation.ParamOne
  ''' </summary>
  ''' <remarks></remarks>
  Public Property OriginalParameters() As New List(Of String)

  ''' <summary>
  ''' Holds the same parameters as OriginalParameters (same convention) but with the variables replaced by their current values (through DoVariableReplacements)
  ''' This can be easily populated by calling "DoStandardConversion", otherwise the function can do its own replacement.
  ''' </summary>
  ''' <remarks></remarks>
  Public Property ProcessedParameters() As New List(Of String)


  ''' <summary>
  ''' Helper function to introspect each parameter within OriginalParameters, apply the variable replacements to each on and
  ''' store it as the same index within ProcessedParameters for the parameter
  ''' </summary>
  ''' <param name="si">The script instance to process the variables from</param>
  ''' <param name="numberOfParameters">The number of parameters that are allowed (usually 5 but can be overridden).  We never
  ''' process anything above this value (like %errorlevel% for On Error GoTo, etc)</param>
  ''' <remarks></remarks>
  Public Sub DoStandardConversion(ByVal si As IScriptInstance, ByVal numberOfParameters As Integer)
    ' Loop through the number of parameters (usually 5) and just run variable replacements on each.
    For i As Integer = 0 To numberOfParameters - 1
      ' Stops at the shorter of the limit and the original count. A limit of 5 with 3 originals
      ' fills indices 0 to 2 only.
      If (Me.OriginalParameters.Count > i) Then
        ' Adds rather than sets, so ProcessedParameters must start empty for its indices to
        ' match OriginalParameters. Replacement runs once, so a substituted value is kept
        ' as it is.
        Me.ProcessedParameters.Add(si.DoVariableReplacements(Me.OriginalParameters.Item(i)))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Falls back from the processed value to a freshly replaced original, then to an empty string
  ''' when the index is past both lists.
  ''' </summary>
  Public Function SafeGetProcessedParameter(si As IScriptInstance, index As Integer) As String
    If index < Me.ProcessedParameters.Count Then Return Me.ProcessedParameters.Item(index)
    If index < Me.OriginalParameters.Count Then Return si.DoVariableReplacements(Me.OriginalParameters.Item(index))
    Return ""
  End Function

End Class
