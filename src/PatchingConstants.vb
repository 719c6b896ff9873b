''' <summary>
''' Codes for the script types a patching host runs (IPatchingHost.ExcuteScriptFile, and
''' IScriptProcessorHost.QueueExcuteScript). They match the AdvancedInstructionTypes that select
''' them, so both stay in step.
''' </summary>
Public NotInheritable Class PatchingConstants
    Public Enum ScriptFileType As Integer
        VisualBasic = 1
        Batch = 2
        PowerShell = 3
        PowerShellBypass = 4
    End Enum
End Class
