' Shared helpers used while patching a host, written against IPatchingHost and related script-host
' interfaces. One part checks a SoftwareDefinition's operating-system restrictions (bitness,
' server versus workstation, version class). Another evaluates an InstallSearch tree against
' installed software. RunSoftwareDefinitionBasics drives one install: it downloads files, runs an
' optional pre-instruction through RunAdvancedInstruction, runs the command line, verifies the
' result with FindSoftwareThatMatchesSearch, then runs an optional post-instruction. A dictionary
' of replacement variables is threaded through these steps, and download aliases are added to it
' along the way. Everything reports progress by appending lines to a caller-supplied
' StringBuilder.
Option Explicit On


Public Module PatchUtilities

#Region "RSA Keys Used By Patching"
    ''' <summary>
    ''' An RSA public key in the .NET RSAKeyValue XML layout, kept beside its key size in bits.
    ''' </summary>
    Public Const PATCHING_PUBLIC_KEY As String = "<RSAKeyValue><Modulus>zReGt/VEDTp7qCd+amFiLxSn5+H7dGjfWJcC5I/Abu+9HqwqoPlt/q2KxfY4W8Dzcv9noZBXphHHFsIJ6U7/9xmBkuvbW/nHcp0QZzY/xTNPTEsxRVzyjyPRNM2Jq4jMrCiZfp2Kj6vdSIRVjUro7+ibUyDfeZtR9lbQMzbuv0A2DolYGPu5NXK2UQIqD41aqja7aDpe4otw2I7ia2q22J8m/WOsjvG9VI130mn8T35VvI5CX93oAASlcMJo2f6kcvWT2HhAwdDGl3VF3j9K7htg+oaP2e7Da/P/+0gKuQjsWpuWpDWz8IoC8vuZ+brz4v8h14TWfs5Dsfk3XfyODQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    Public Const PATCHING_KEY_SIZE As Integer = 2048

#End Region

#Region "Software Install Validation"
    ''' <summary>
    ''' These thresholds are tested from newest to oldest in ValidateApplicableOperatingSystems, so
    ''' each one only has to mark the lowest version of its class.
    ''' </summary>
    Private WINDOWS_TEN_VERSION As New Version(10, 0)
    Private WINDOWS_EIGHT_ONE_VERSION As New Version(6, 3)
    Private WINDOWS_EIGHT_VERSION As New Version(6, 2)
    Private WINDOWS_SEVEN_VERSION As New Version(6, 1)
    Private WINDOWS_VISTA_VERSION As New Version(6, 0)

    ''' <summary>
    ''' Maps a search key, compared case-insensitively, to a property of the installed software; any
    ''' other key yields "", which is still passed on to the comparison.
    ''' </summary>
    Private Function ConvertObjectModelToName(objectModelName As String, installedSoftare As IInstalledSoftware, remoteHost As IPatchingHost) As String
        Select Case objectModelName.ToLower()
            Case "software.name"
                Return installedSoftare.DisplayName
            Case "software.version"
                Return installedSoftare.Version
            Case "software.installlocation"
                Return installedSoftare.InstallLocation
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Evaluates one search node recursively against one installed program. Any exception below
    ''' this node, and any node type not listed, yields False after logging through remoteHost.
    ''' </summary>
    Private Function CheckForSearchMatch(searchNode As InstallSearch.AbstractSearchNode, installedSoftware As IInstalledSoftware, remoteHost As IPatchingHost) As Boolean
        Try
            Select Case searchNode.NodeType
                ' Both node types need every child to match, so a node with no children matches.
                Case InstallSearch.SearchType.AndNode, InstallSearch.SearchType.AnyMeetsNode
                    For Each nextNode As InstallSearch.AbstractSearchNode In searchNode.ChildrenNodes
                        If CheckForSearchMatch(nextNode, installedSoftware, remoteHost) = False Then
                            Return False
                        End If
                    Next
                    Return True
                ' Needs at least one child to match, so a node with no children never matches.
                Case InstallSearch.SearchType.OrNode
                    For Each nextNode As InstallSearch.AbstractSearchNode In searchNode.ChildrenNodes
                        If CheckForSearchMatch(nextNode, installedSoftware, remoteHost) = True Then
                            Return True
                        End If
                    Next
                    Return False
                Case InstallSearch.SearchType.NotNode
                    ' True when at least one child fails to match; with one child this is a plain
                    ' negation, and with no children All is True so the result is False.
                    Return Not searchNode.ChildrenNodes.All(Function(n) CheckForSearchMatch(n, installedSoftware, remoteHost))
                Case InstallSearch.SearchType.ComparisonNode
                    ' The key is resolved to the software's actual value, then compared with the
                    ' node's DataKey using the node's operator.
                    Dim softwareValue As String = ConvertObjectModelToName(searchNode.EvvaLinObjectKey, installedSoftware, remoteHost)
                    Return EvvaLinComparer.DoComparison(softwareValue, searchNode.ComparisonOperator, searchNode.DataKey)
            End Select


        Catch ex As Exception
            remoteHost.LogEvent("Error in CheckForSearchMatch:" & ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the first entry in list order whose properties satisfy the whole search tree, or
    ''' Nothing when none does or when an exception (such as a Nothing list or search) is caught and
    ''' logged.
    ''' </summary>
    Public Function FindSoftwareThatMatchesSearch(installedSoftwareList As List(Of IInstalledSoftware), searchToRun As InstallSearch, remoteHost As IPatchingHost) As IInstalledSoftware
        Try
            For Each nextSoftware In installedSoftwareList
                If CheckForSearchMatch(searchToRun.RootNode, nextSoftware, remoteHost) = True Then
                    Return nextSoftware
                End If
            Next

        Catch ex As Exception
            remoteHost.LogEvent("Error in FindSoftwareThatMatchesSearch: " & ex.Message)
        End Try

        Return Nothing
    End Function
#End Region

#Region "Advanced Instruction Support"
    ''' <summary>
    ''' Dispatches on the instruction type. Every path that returns gives True, so failures show
    ''' only as text appended to progressLog or as exceptions thrown out of the host calls.
    ''' </summary>
    Public Function RunAdvancedInstruction(instructionToRun As SoftwareDefinition.DefinitionBasics.AdvancedInstruction, patchingHost As IPatchingHost, remoteHost As IScriptProcessingUnitHost, progressLog As System.Text.StringBuilder, varList As Dictionary(Of String, String)) As Boolean
        Select Case instructionToRun.InstructionType
            Case SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunBatchFile
                Dim batchResult As String = patchingHost.ExcuteScriptFile(VelbeNor.PatchingConstants.ScriptFileType.Batch, instructionToRun.InstructionSupport, "", 1)
                progressLog.AppendLine(String.Format("Result of Batch File: {0}", batchResult))
            Case SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunCustomScript
                ' For a custom script, the instruction text is unpacked from XML into a
                ' PackedScript and then wrapped in a ScriptInstance. The instruction's own runtime
                ' variables are set first and varList second, and the target OS is set before the
                ' instance is queued.
                Dim spuHost As New ScriptProcessingUnit(remoteHost)
                Dim scriptToRun As New PackedScript()
                scriptToRun.RevertFromXmlString(instructionToRun.InstructionSupport)
                Dim scriptToExecute As New ScriptInstance(scriptToRun)
                scriptToExecute.SetVariables(instructionToRun.RuntimeVariables)
                If Not varList Is Nothing Then
                    scriptToExecute.SetVariables(varList)
                End If
                scriptToExecute.TargetOs = patchingHost.GetOperatingSystem()
                spuHost.AddScriptInstance(scriptToExecute)
                ' Polls every 50 ms until the script reports it has finished; there is no timeout,
                ' so a script that never finishes blocks this call.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until scriptToExecute.IsFinished = True
                spuHost.ResetKeepRunningFlag()

                progressLog.AppendLine(scriptToExecute.ScriptLog)

            Case SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunPowershell
                Dim powershellResult As String = patchingHost.ExcuteScriptFile(VelbeNor.PatchingConstants.ScriptFileType.PowerShell, instructionToRun.InstructionSupport, "", 1)
                progressLog.AppendLine(String.Format("Result of Powershell File: {0}", powershellResult))
            Case SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunPowershellBypass
                Dim powershellBypassResult As String = patchingHost.ExcuteScriptFile(VelbeNor.PatchingConstants.ScriptFileType.PowerShellBypass, instructionToRun.InstructionSupport, "", 1)
                progressLog.AppendLine(String.Format("Result of Powershell Bypass File: {0}", powershellBypassResult))

            Case SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunVBScript
                Dim vbScriptResult As String = patchingHost.ExcuteScriptFile(VelbeNor.PatchingConstants.ScriptFileType.VisualBasic, instructionToRun.InstructionSupport, "", 1)
                progressLog.AppendLine(String.Format("Result of VB Script File: {0}", vbScriptResult))

            Case SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunRemoteAgentScript
        End Select

        Return True
    End Function
#End Region

#Region "Software Definition Basics"
    ''' <summary>
    ''' Does plain, case-sensitive substring replacement of each variable name with its value, in
    ''' dictionary enumeration order. For example {"%setup%" -&gt; "C:\t\s.exe"} turns "%setup% /q"
    ''' into "C:\t\s.exe /q". A value that contains another variable's name may be replaced again by
    ''' a later key.
    ''' </summary>
    Private Function CheckForReplacementVariables(originalString As String, varList As Dictionary(Of String, String)) As String
        If varList Is Nothing OrElse varList.Count = 0 Then
            Return originalString
        End If

        Dim varName As String
        For Each varName In varList.Keys
            If originalString.Contains(varName) Then
                originalString = originalString.Replace(varName, varList(varName))
            End If
        Next

        Return originalString
    End Function

    ''' <summary>
    ''' Runs three checks in order: bitness, then server versus workstation, then version class. The
    ''' first one that fails logs a reason and returns False. A bit size other than 32 or 64 skips
    ''' the bitness check.
    ''' </summary>
    Public Function ValidateApplicableOperatingSystems(sd As SoftwareDefinition, patchingHost As IPatchingHost, progressLog As System.Text.StringBuilder) As Boolean
        progressLog.AppendLine("Validating Applicable Operating System Requirements")

        ' Check bitness against allowed values
        Select Case patchingHost.GetOperatingSystemBitSize()
            Case 32
                If Not sd.IsOsBitSizeAllowed(SoftwareDefinition.OperatingSystemBitSizes.x32) Then
                    progressLog.AppendLine("Failure: 32 bit operating systems not allowed")

                    Return False
                End If
            Case 64
                If Not sd.IsOsBitSizeAllowed(SoftwareDefinition.OperatingSystemBitSizes.x64) Then
                    progressLog.AppendLine("Failure: 64 bit operating systems not allowed")

                    Return False
                End If
        End Select

        ' Check server validity
        If patchingHost.IsOperatingSystemServer() Then
            If Not sd.IsOsTypeAllowed(SoftwareDefinition.OperatingSystemTypes.Server) Then
                progressLog.AppendLine("Failure: Windows servers are not allowed")

                Return False
            End If
        Else
            If Not sd.IsOsTypeAllowed(SoftwareDefinition.OperatingSystemTypes.WindowsWorkstation) Then
                progressLog.AppendLine("Failure: Windows workstations are not allowed")

                Return False
            End If
        End If


        ' Check version restrictions
        Dim detectedVersion As Version = patchingHost.GetOperatingSystemVersion

        ' Walks down the thresholds, so each version lands in exactly one class. For example,
        ' 6.3.9600 is below 10.0 but at least 6.3, so it is checked as the 8.1/2012R2 class, while
        ' 6.1.7601 falls through to the 7/2008R2 class. Anything below 6.0 is treated as the
        ' XP/2003 class.
        If detectedVersion >= WINDOWS_TEN_VERSION Then
            ' Windows 10/2016
            If Not sd.IsOsClassAllowed(SoftwareDefinition.OperatingSystemVersionClasses.Windows10Server2016) Then
                progressLog.AppendLine("Failure: Windows 10 is not allowed")

                Return False
            End If
        ElseIf detectedVersion >= WINDOWS_EIGHT_ONE_VERSION Then
            ' Windows 8.1/2012R2
            If Not sd.IsOsClassAllowed(SoftwareDefinition.OperatingSystemVersionClasses.Windows81Server2012R2) Then
                progressLog.AppendLine("Failure: Windows 8.1/2012R2 is not allowed")

                Return False
            End If
        ElseIf detectedVersion >= WINDOWS_EIGHT_VERSION Then
            ' Windows 8/2012
            If Not sd.IsOsClassAllowed(SoftwareDefinition.OperatingSystemVersionClasses.Windows8Server2012) Then
                progressLog.AppendLine("Failure: Windows 8/2012 is not allowed")

                Return False
            End If
        ElseIf detectedVersion >= WINDOWS_SEVEN_VERSION Then
            ' Windows 7/2008-2R
            If Not sd.IsOsClassAllowed(SoftwareDefinition.OperatingSystemVersionClasses.Windows7Server2008R2) Then
                progressLog.AppendLine("Failure: Windows 7/2008R2 is not allowed")

                Return False
            End If
        ElseIf detectedVersion >= WINDOWS_VISTA_VERSION Then
            ' Windows Vista/2008
            If Not sd.IsOsClassAllowed(SoftwareDefinition.OperatingSystemVersionClasses.WindowsVistaServer2008) Then
                progressLog.AppendLine("Failure: Vista/2008 is not allowed")

                Return False
            End If
        Else
            ' Windows XP/2003
            If Not sd.IsOsClassAllowed(SoftwareDefinition.OperatingSystemVersionClasses.WindowsXPServer2003) Then
                progressLog.AppendLine("Failure: XP/2003 is not allowed")

                Return False
            End If
        End If

        progressLog.AppendLine("Success: All Operating System Requirements have been met.")
        Return True
    End Function

    ''' <summary>
    ''' Stops at the first failing stage and returns False; True means the command ran and, when a
    ''' search is given, matching software was found.
    ''' </summary>
    Public Function RunSoftwareDefinitionBasics(definitionBasics As SoftwareDefinition.DefinitionBasics, patchingHost As IPatchingHost, spu As IScriptProcessingUnitHost, progressLog As System.Text.StringBuilder, Optional varList As Dictionary(Of String, String) = Nothing, Optional searchToRun As InstallSearch = Nothing) As Boolean
        Dim failedDownloadHash As New Hashtable
        Dim downloadedFileHash As New Hashtable
        Dim localFilePath As String
        ' A Nothing varList is replaced by a local dictionary. A dictionary the caller passes in
        ' is changed in place, because alias variables are added to it.
        If varList Is Nothing Then varList = New Dictionary(Of String, String)

        progressLog.AppendLine("Downloading required files")
        For Each nextDownload In definitionBasics.DownloadFiles
            ' Variables are replaced before environment expansion, so a path can use an alias set
            ' by an earlier download in this same loop.
            localFilePath = patchingHost.ExpandEnvironment(CheckForReplacementVariables(nextDownload.FileLocation, varList))
            ' Entries are keyed by local path: a second entry with an already downloaded path is
            ' skipped, and its alias is not set.
            If downloadedFileHash.Contains(localFilePath) Then
                progressLog.AppendLine(String.Format("   Skipping {0} - already downloaded", nextDownload.DownloadUrl))
            Else
                progressLog.AppendLine(String.Format("   Attempting to download from {0}", nextDownload.DownloadUrl))
                If patchingHost.DownloadFile(nextDownload.DownloadUrl, localFilePath) = True Then
                    progressLog.AppendLine("      Succeeded")
                    If Not downloadedFileHash.ContainsKey(localFilePath) Then
                        downloadedFileHash.Add(localFilePath, nextDownload.DownloadUrl)
                    End If
                    ' A failed path is not recorded as downloaded, so a later entry with the same
                    ' path retries it, and a success clears the earlier failure.
                    If failedDownloadHash.Contains(localFilePath) Then
                        failedDownloadHash.Remove(localFilePath)
                    End If
                    ' The alias variable points at the local path, so later commands and scripts
                    ' can refer to the file (varList is never Nothing here, see above).
                    If nextDownload.AliasName.Length > 0 Then
                        ' This file has an alias name, create the variable and
                        Dim aliasVarName = nextDownload.AliasNameAsVariable()
                        If varList.ContainsKey(aliasVarName) Then
                            varList(aliasVarName) = localFilePath
                        Else
                            varList.Add(aliasVarName, localFilePath)
                        End If
                    End If
                Else
                    progressLog.AppendLine("      Failed")
                    If Not failedDownloadHash.Contains(localFilePath) Then
                        failedDownloadHash.Add(localFilePath, nextDownload.DownloadUrl)
                    End If
                End If
            End If
        Next

        ' Any path that never succeeded stops the run before the pre-instruction or the command
        ' executes.
        If failedDownloadHash.Count > 0 Then
            progressLog.AppendLine("Failed to get required files - exiting")
            Return False
        End If

        If definitionBasics.PreInstruction.InstructionType <> SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.DoNothing Then
            If RunAdvancedInstruction(definitionBasics.PreInstruction, patchingHost, spu, progressLog, varList) = False Then
                progressLog.AppendLine("Pre-Command advanced execution failed - exiting")
                Return False
            End If
        End If

        ' Here environment expansion happens before variable replacement, the reverse of the order
        ' used for download paths.
        Dim CommandToRun As String = patchingHost.ExpandEnvironment(definitionBasics.ExecutionCommand)
        CommandToRun = CheckForReplacementVariables(CommandToRun, varList)

        Dim ParametersToUse As String = patchingHost.ExpandEnvironment(definitionBasics.ExecutionParameters)
        ParametersToUse = CheckForReplacementVariables(ParametersToUse, varList)

        progressLog.AppendLine("Executing command line: " & CommandToRun)
        progressLog.AppendLine("   Args: " & ParametersToUse)

        ' The command's result is only logged; success is judged by the install search that
        ' follows, and without a search the install is not verified.
        Dim result As String = patchingHost.ExecuteCommandLine(CommandToRun, ParametersToUse)
        progressLog.AppendLine("   Result: " & result)

        Dim verifiedSoftware As IInstalledSoftware = Nothing
        If searchToRun IsNot Nothing Then
            verifiedSoftware = PatchUtilities.FindSoftwareThatMatchesSearch(patchingHost.GetInstalledSoftware(), searchToRun, patchingHost)
            If verifiedSoftware Is Nothing Then
                progressLog.AppendLine("Software installation failed - exiting")
                Return False
            End If
        End If

        If definitionBasics.PostInstruction.InstructionType <> SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.DoNothing Then
            ' The post-instruction's runtime variables are cleared on every run, so an install
            ' location from an earlier call cannot carry over. The location is added only when a
            ' search found the software.
            definitionBasics.PostInstruction.RuntimeVariables.Clear()
            If verifiedSoftware IsNot Nothing Then
                definitionBasics.PostInstruction.RuntimeVariables.Add("%installedsoftwarelocation%", verifiedSoftware.InstallLocation)
            End If

            If RunAdvancedInstruction(definitionBasics.PostInstruction, patchingHost, spu, progressLog, varList) = False Then
                progressLog.AppendLine("Post-Command advanced execution failed - exiting")
                Return False
            End If
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Returns a new empty list; the argument only lets the compiler infer T.
    ''' </summary>
    Public Function CreateListFromSingle(Of T)(unused As T) As List(Of T)
        Return New List(Of T)
    End Function

#Region "Reboot Handling"
    ''' <summary>
    ''' Turns a reboot-action code into display text; codes 0 to 3 have labels and any other value
    ''' gives "N/A".
    ''' </summary>
    Public Function GetRebootAction(rebootAction As Integer) As String
        Select Case rebootAction
            Case 0
                Return "Suppress Reboot and Alert"
            Case 1
                Return "During Windows Update"
            Case 2
                Return "Scheduled"
            Case 3
                Return "Disable Reboot Window / Use Reboot Mode"
            Case Else
                Return "N/A"
        End Select
    End Function

    ''' <summary>
    ''' Turns a reboot-mode code into display text; codes 0 to 4 have labels and any other value
    ''' gives "N/A".
    ''' </summary>
    Public Function GetRebootMode(rebootMode As Integer) As String
        Select Case rebootMode
            Case 0
                Return "Not Set"
            Case 1
                Return "Now"
            Case 2
                Return "Ask"
            Case 3
                Return "Ask then Allow"
            Case 4
                Return "Ask then Deny"
            Case Else
                Return "N/A"
        End Select
    End Function
#End Region

End Module
