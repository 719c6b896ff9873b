
Public Class ScriptUtilities
    Public Const CURRENT_INVENTORY_SOFTWARE_THRESHOLD As Integer = 1200
    Public Const CURRENT_INVENTORY_AUTOSTARTUP_THRESHOLD As Integer = 10
    Public Const CURRENT_INVENTORY_EVENTLOG_THRESHOLD As Integer = 10


    ''' <summary>
    ''' Puts a ":" between the key and the value name, unless the path already holds one. HKEY_ root
    ''' names are then shortened, in any letter case. The splits below need at least one backslash;
    ''' without one, Substring(0, -1) throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function ConvertScriptRegsitryParameterToCommandRegistryParameter(ByVal parameter As String, ByVal ScriptInstance As IScriptInstance) As String
        ' added step 14 implement Clean_Dir - a  variable is created
        ' if the name contains a slash, rather than a backslash, look for a last backslash
        If ScriptInstance.CurrentFunctionId = PackedScript.FunctionIdentifiers.RegistryDeleteKey AndAlso Not parameter.IndexOf(":") > -1 Then
            ' For function 14 the trailing backslash moves behind the value name, so
            ' "HKLM\Software\App\" becomes "HKLM\Software:App\".
            If parameter.EndsWith("\") Then
                parameter = parameter.TrimEnd("\"c)
                parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) & ":" & parameter.Substring(parameter.LastIndexOf("\"c) + 1, parameter.Length - parameter.LastIndexOf("\"c) - 1) & "\"
            Else
                parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) & ":" & parameter.Substring(parameter.LastIndexOf("\"c) + 1, parameter.Length - parameter.LastIndexOf("\"c) - 1)
            End If
        ElseIf Not parameter.IndexOf(":") > -1 Then
            If parameter.EndsWith("\") Then
                ' A key with no value name gets an empty one, so "HKLM\Software\App\" becomes
                ' "HKLM\Software\App\:".
                parameter += ":"
            Else
                ' The last segment becomes the value name, so "HKLM\Software\App\Ver" becomes
                ' "HKLM\Software\App:Ver".
                parameter = parameter.Substring(0, parameter.LastIndexOf("\"c)) & ":" & parameter.Substring(parameter.LastIndexOf("\"c) + 1, parameter.Length - parameter.LastIndexOf("\"c) - 1)
            End If
        End If
        ' and substitute for full name here.
        parameter = System.Text.RegularExpressions.Regex.Replace(parameter, "HKEY_CURRENT_USER", "HKCU", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        parameter = System.Text.RegularExpressions.Regex.Replace(parameter, "HKEY_LOCAL_MACHINE", "HKLM", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        parameter = System.Text.RegularExpressions.Regex.Replace(parameter, "HKEY_USERS", "HKUU", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Only these five spellings, each followed by a backslash, are removed.
        If Not ScriptInstance.IsTargetOs64Bit Then parameter = parameter.Replace("Wow6432Node\", "").Replace("wow6432node\", "").Replace("Wow6432node\", "").Replace("WOW6432NODE\", "").Replace("WOW6432Node\", "")

        Return parameter
    End Function


    ''' <summary>
    ''' Returns False only when a jump is tried and JumpToLabel fails. Without "!" it jumps on
    ''' StepSucceeded, and with "!" on StepFailed. Other result codes never jump.
    ''' </summary>
    Public Shared Function HandleIfJumpScenarios(ByVal si As IScriptInstance, ByVal result As ScriptFunctionResult, ByVal jumpInformation As String) As Boolean
        Dim conditionMet As Boolean = False
        Dim returnResult As Boolean = True
        Dim negate As Boolean = False
        
        If jumpInformation.StartsWith("!") OrElse jumpInformation.EndsWith("!") Then
            negate = True
            ' Trim removes every leading and trailing "!", so "!!Retry!" negates once and jumps to
            ' "Retry".
            jumpInformation = jumpInformation.Trim("!"c)
        End If

        If negate Then
            conditionMet = result.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed
        Else
            conditionMet = result.ResultCode = ScriptFunctionResult.ResultCodes.StepSucceeded
        End If

        If conditionMet Then
            returnResult = si.JumpToLabel(jumpInformation)
        End If

        Return returnResult
    End Function


    Public Shared Function ReplaceInternalVariables(ByVal originalString As String, ByVal si As IScriptInstance) As String
        If [String].IsNullOrEmpty(originalString) Then
            Return ""
        End If

        Dim varList As List(Of String) = si.GetAllInternalVariableNames()
        For Each s As String In varList
            Try
                ' Count 1 replaces only the first occurrence of each name. CompareMethod.Text
                ' ignores case, so lowering the name does not narrow the match. If getting a value
                ' throws, for example on Nothing, the name stays in the text.
                originalString = Replace(originalString, s.ToLower(), si.GetInternalVariableValue(s).ToString(), 1, 1, CompareMethod.Text)
            Catch ex As Exception

            End Try
        Next

        ' Strings.Replace returns Nothing once its input is empty, for example after the whole
        ' text was replaced by "". This maps that back to "".
        Return If(originalString Is Nothing, "", originalString)
    End Function

    Public Shared Function CreatePowershellCommand(ByVal originalCommand As String, Optional ByVal forPowerShellAsAdmin As Boolean = False) As String
        ' Every leading "~" is removed, and each double quote becomes \" so it stays inside the
        ' quoted -Command argument. Example: ~Get-Item "C:\x" gives powershell.exe!!! -Command
        ' "Get-Item \"C:\x\"".
        originalCommand = originalCommand.TrimStart("~"c).Replace("""", "\""")

        Return If(forPowerShellAsAdmin,
                  String.Format("""%Windir%\System32\Cmd.exe"" /c powershell.exe -Command ""{0}""", originalCommand),
                  String.Format("powershell.exe!!! -Command ""{0}""", originalCommand))
    End Function

    ' CleansePowershellResponse - basically look for various messages returned by powershell shell that are not handled correctly by the ComponentEngineCommand object
    ' (currently clix)
    Public Shared Function CleansePowershellResponse(response As String) As String
        ' Singleline lets "." cross line breaks and the match is greedy. Everything from the first
        ' "#< CLIXML" to the last "</Objs>" goes, including output between two such blocks.
        Return System.Text.RegularExpressions.Regex.Replace(response, "#< CLIXML.*</Objs>", String.Empty, System.Text.RegularExpressions.RegexOptions.Singleline)
    End Function

    ' GetvalueFromNameNumberString - takes strings like StepFailed:3 and gets the value from them
    ' there was the issue that there were strings like this in the Script argument string that have been used as STRINGS but need to be ints for script
    ' functions 12, 13, 64 LoopUntil, LoopWhile, Onerror.  Needed to get this step functioning again because of a bug in <= 6.x that failed to 
    ' always convert these strings to ints, so some customers had to use the old scripts for Win8 parms, instead of the expected newer ones that 
    ' should have been working.  Created this new function to handle cases where this failed.
    Public Shared Function GetValueFromNameNumberString(argString As String) As Integer
        ' Uses the text after the last colon: "StepFailed:3" gives 3 and "7" gives 7. TryParse
        ' stores 0 when it fails, so "StepFailed" gives 0.
        Dim argParts() As String = argString.Split(":"c)
        Dim ret As Integer = -9999
        If argParts.Length > 0 Then
            Integer.TryParse(argParts(argParts.Length - 1), ret)
        End If
        Return ret
    End Function

    Public Shared Function ConvertToScriptVariableName(ByVal originalParameter As String) As String
        ' Nothing also equals "" here, so it gives "@@" as well. A lone "@" comes back unchanged,
        ' and both "name" and "@name" give "@name@".
        If originalParameter = "" Then
            Return "@@"
        End If

        If Not originalParameter.StartsWith("@") Then
            originalParameter = "@" & originalParameter
        End If
        If Not originalParameter.EndsWith("@") Then
            originalParameter &= "@"
        End If

        Return originalParameter
    End Function

    Public Shared Function ConvertToInternalVariableName(ByVal originalParameter As String) As String
        ' Same rules with "%": Nothing gives "%%", "%" stays "%", and "name" gives "%name%".
        If originalParameter = "" Then
            Return "%%"
        End If

        If Not originalParameter.StartsWith("%") Then
            originalParameter = "%" & originalParameter
        End If
        If Not originalParameter.EndsWith("%") Then
            originalParameter &= "%"
        End If

        Return originalParameter
    End Function

    Public Shared Function NormalizeShellResponse(ByVal input As String) As String
        ' The replacements run after trimming, so "ok" followed by vbBack gives "ok " with a
        ' trailing space.
        Return input.Trim().TrimEnd(ControlChars.Lf).TrimEnd(ControlChars.Cr).Replace(vbNullChar, "").Replace(vbBack, " ")
    End Function

    Public Shared Function ListToString(ByVal commandList As List(Of Integer)) As String
        Dim resultString As New System.Text.StringBuilder()

        ' A comma follows every id, the last included: {3, 7} gives "3,7,", and an empty list
        ' gives "".
        For Each commandId As Integer In commandList
            resultString.Append(commandId.ToString())
            resultString.Append(",")
        Next

        Return resultString.ToString()
    End Function

    Public Shared Function FormatScriptLogMessage(ByVal message As String, ByVal scriptInstance As IScriptInstance, Optional ByVal computerId As Integer = 0) As String
        ' Only message is quoted, after EscapeStringForSql. An empty TargetClientId becomes 0, but
        ' non-numeric text makes CInt throw. ScriptStatus is always 2.
        Return String.Format("Insert into h_Scripts (ScriptID,ComputerID,ClientID,StepID,ScriptStatus,Message,ScriptInstanceID) Values ({0},{1},{2},{3},{4},'{5}',{6})",
                             scriptInstance.LoggingScriptId, computerId,
                             If(scriptInstance.TargetClientId.Length > 0, CInt(scriptInstance.TargetClientId), 0),
                             scriptInstance.CurrentFunctionId, 2, StringUtilities.EscapeStringForSql(message), scriptInstance.ScriptInstanceID)
    End Function

    ' SQl STATMENTS FOR INVENTORY RECOVERY original names *FunctionEngine.SQL_<name of SQL function>
    ' Actually, I AM NOT SURE if these are needed.  Might be remnants
    ' of VBS4 code.  If needed, see the VBS4 script manager for details
    ' on how they were used.
    ' ******
    Public Shared Function SqlIsCurrentInventoryDisk(ByVal computerId As String) As String
        ' The query returns 0 when LastContact is over 10 minutes old. Otherwise it returns
        ' minutes since the newest Last_Date row, for example 30 for a row 30 minutes old. No row
        ' gives an empty result.
        Return "Select IF(Computers.LastContact<DATE_ADD(NOW(), Interval -10 minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) from drives Join Computers Using(ComputerID) " & _
               String.Format("Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
    End Function


    Public Shared Function SqlIsCurrentInventorySoftware(ByVal computerId As String) As String
        Return "Select IF(Computers.LastContact<DATE_ADD(NOW(), Interval -10 minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) from software Join Computers Using(ComputerID) " & _
               String.Format("Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
    End Function


    Public Shared Function SqlIsCurrentInventoryAutostartup(ByVal computerId As String) As String
        Return "Select IF(Computers.LastContact<DATE_ADD(NOW(), Interval -10 minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) from autostartup Join Computers Using(ComputerID) " & _
               String.Format(" Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
    End Function

    Public Shared Function SqlIsCurrentInventoryEventlogs(ByVal computerId As String) As String
        Return "Select IF(Computers.LastContact<DATE_ADD(NOW(), Interval -10 minute),0,TIMESTAMPDIFF(MINUTE,Last_Date,NOW())) from eventlogs Join Computers Using(ComputerID) " & _
               String.Format("Where ComputerID={0} Order by Last_Date DESC LIMIT 1", SqlComputerId(computerId))
    End Function

    ' computer ids are numeric; only a number goes into the statement
    Private Shared Function SqlComputerId(ByVal computerId As String) As Integer
        Dim id As Integer = 0
        ' Text that is not a whole number, such as "12a", becomes 0, so the query asks for
        ' ComputerID 0 instead of failing.
        Integer.TryParse(computerId, id)
        Return id
    End Function

    ' TestOperatingSystemFilter - Looks at a filter code (from args of a DoIf function, ideally - getOSFilterValue
    ' should be used to convert text to integet codes) to see if the filter 
    ' code should match.As of 7.0.X there appear to be only 7 values that are 
    ' actually supported:
    ' OS 2000
    ' OS NT
    ' OS XP
    ' OS Vista
    ' OS Server (2000+?)
    ' OS 64-bit
    ' OS 32-bit
    ' OS Win9x
    ' OS Win7
    ' OS Linux
    ' OS Win2003
    ' OS Win8
    ' For this version, Darwin/MacOS has been added, along with all versions
    ' of Windows past XP.  As of 7/14/2014,
    ' the list of supported filters is as follows:

    '    1 - OS 2000
    '    2 - OS NT
    '    3 - OS XP
    '    4 - OS Vista
    '    5 - OS Server (2000+?)
    '    6 - Server 2003
    '    7 - OS 32-bit
    '    8 - OS 64-bit

    '    9 - Server/Workstation 2003 (Includes XP)
    '   10 - Server/Workstation 2008 and Above
    '   11 - Server 2008
    '   12 - Workstation 7
    '   13 - OS MAC
    '   14 - OS Linux
    '   15 - OS CE
    '   16 - Non-Microsoft computers

    '   17 - All Microsoft OSes/CE
    '   18 - Workstations
    '   19 - Servers
    '   20 - Small Business Server
    '   21 - Windows 8 (both workstation series)
    '   22 - Windows 8 Workstations
    '   23 - Server 2012
    '   24 - OS Win9x - (This is a filter code, but is obsolete in this version)
    '   25 - Server 2008 R2
    '   26 - Server 2012 R2
    '   27 - Windows 10 or Server 2016
    '   28 - Windows 10
    '   29 - Server 2016

    Private Shared Function IsScriptFuncionDisabled(ByVal filterCode As Integer) As Boolean

        ' disabled when the high bit is set, or for the obsolete Win9x filter (24)
        Return (filterCode And PackedScript.DISABLED_SCRIPT_FLAG) <> 0 OrElse filterCode = 24

    End Function

    ''' <summary>
    ''' &amp;H80000000 is the Integer sign bit, so any negative code counts as disabled and returns
    ''' False. Codes without a Case, and any exception, also give False.
    ''' </summary>
    Public Shared Function TestOperatingSystemFilter(ByVal filterCode As Integer, ByVal si As ScriptInstance) As Boolean
        Try

            If IsScriptFuncionDisabled(filterCode) Then
                Return False
            End If

            ' format is OS<text> - no args after!!!
            If filterCode = 0 OrElse Not si.HasScriptVariable("@computerid@") Then
                Return True ' no filter or no computer id (not an agent function) - ignore
            End If

            ' now get osinfo, which includes servicepack on API level 25
            Dim osString As String = si.TargetOs

            ' IndexOf(String) is case-sensitive, and most tokens need surrounding spaces, so a
            ' string ending in "XP" fails " XP ".
            Select Case filterCode
                Case 1 ' case sensitive = OS 2000
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" 2000 ") > -1 Then
                        Return True
                    End If
                Case 2 ' OS NT
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" NT ") > -1 Then
                        Return True
                    End If
                Case 3 ' OS XP
                    ' NT 5.1
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" XP ") > -1 Then
                        Return True
                    End If

                Case 4 ' OS Vista
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" Vista") > -1 Then
                        Return True
                    End If

                Case 5 ' OS Server (2000+?)
                    ' Both " 2000 " and " Server " are needed, so "Windows Server 2003" does not
                    ' match.
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" 2000 ") > -1 AndAlso osString.IndexOf(" Server ") > -1 Then
                        Return True
                    End If


                Case 6 ' Server 2003
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf("Server 2003") > -1 Then
                        Return True
                    End If

                Case 7 ' OS 32-bit
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        ' Any Windows string lacking " x64" counts as 32-bit, even one naming no
                        ' architecture.
                        If osString.IndexOf(" x64") = -1 Then
                            Return True
                        End If
                    End If

                Case 8 ' OS 64-bit
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf(" x64") > -1 Then
                            Return True
                        End If
                    End If

                Case 9 ' Server/Workstation 2003 (Includes XP)
                    If osString.IndexOf("Windows") > -1 Then ' note - for servers, the more detailed version includes prefixes, while the generic 
                        ' version will just give the version name (i.e. "Windows Server 2008 R2 x64", but "Hyper-V Server 2008 R2 x64")
                        If osString.IndexOf(" XP ") > -1 OrElse osString.IndexOf("Server 2003") > -1 Then
                            Return True
                        End If
                    End If

                ' The outer test needs "Windows", so "Hyper-V Server 2008 R2 x64" fails before "
                ' Hyper-V " is checked.
                Case 10 ' Server/Workstation 2008 and Above
                    If osString.IndexOf("Windows") > -1 Then ' note - for servers, the more detailed version includes prefixes, while the generic 
                        ' version will just give the version name (i.e. "Windows Server 2008 R2 x64", but "Hyper-V Server 2008 R2 x64")
                        If osString.IndexOf(" 2008") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 OrElse osString.IndexOf(" Vista") > -1 OrElse
                            osString.IndexOf(" 7 ") > -1 OrElse osString.IndexOf(" 2011") > -1 OrElse osString.IndexOf(" 2010") > -1 Then
                            Return True
                        End If
                    End If

                Case 11 ' Server 2008
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf("2008") > -1 AndAlso osString.IndexOf("R2") = -1 Then
                            Return True
                        End If
                    End If

                Case 12 ' Workstation 7
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" 7 ") > -1 Then
                        Return True
                    End If

                Case 13 ' OS MAC
                    If osString.IndexOf("Darwin") > -1 Then
                        Return True
                    End If
                    
                Case 14 ' OS Linux
                    If osString.IndexOf("Linux") > -1 Then
                        Return True
                    End If


                Case 15 ' OS CE
                    If osString.IndexOf("Windows CE") > -1 Then
                        Return True
                    End If

                Case 16 ' non-ms os
                    If osString.IndexOf("Windows") = -1 AndAlso osString.IndexOf(" Hyper-V ") = -1 Then
                        Return True
                    End If


                Case 17 ' ms os including all workstations and servers, not CE
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf("Windows CE") = -1 Then
                            Return True
                        End If
                    End If

                Case 18 ' workstation (non-server) (now includes XP, Vista,7,8 and 2003, 2008, including R2)
                    ' Any "Server" rules a string out, while "Windows CE" passes.
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf("Server") = -1 Then
                        Return True
                    End If

                Case 19 ' server 
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf("Server") > -1 Then
                            Return True
                        End If
                    End If

                Case 20 ' Small Business Server:
                    If osString.IndexOf("Small Business Server") > -1 Then
                        Return True
                    End If

                Case 21 ' both Windows 8 main versions (workstation and business server, IINM, it's the same filter code)
                    If osString.IndexOf("Windows") > -1 Then
                        ' " 2012" lets Server 2012 and 2012 R2 match too.
                        If osString.IndexOf(" 2012") > -1 OrElse osString.IndexOf(" 8 ") > -1 OrElse osString.IndexOf(" 8.1 ") > -1 OrElse osString.EndsWith(" 8") OrElse osString.EndsWith(" 8.1") Then
                            Return True
                        End If
                    End If
                    

                Case 22 ' Windows 8 workstations
                    If osString.IndexOf("Windows") > -1 Then
                        If osString.IndexOf(" 8 ") > -1 OrElse osString.IndexOf(" 8.1 ") > -1 OrElse osString.EndsWith(" 8") OrElse osString.EndsWith(" 8.1") Then
                            Return True
                        End If
                    End If
                    

                Case 23 ' Server 2012
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf(" 2012") > -1 AndAlso osString.IndexOf("R2") = -1 Then
                            Return True
                        End If
                    End If

                Case 25 ' Server 2008 R2
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf(" 2008") > -1 OrElse osString.IndexOf(" 2011") > -1 OrElse osString.IndexOf(" 2010") > -1 Then
                            If osString.IndexOf("R2") > -1 Then
                                Return True
                            End If
                        End If
                    End If

                Case 26 ' Server 2012 R2
                    If osString.IndexOf("Windows") > -1 OrElse osString.IndexOf(" Hyper-V ") > -1 Then
                        If osString.IndexOf(" 2012") > -1 AndAlso osString.IndexOf("R2") > -1 Then
                            Return True
                        End If
                    End If

                Case 27 ' Windows 10 or Server 2016
                    ' AndAlso binds tighter than OrElse, so this matches "Windows 10", or
                    ' "Windows" together with " 2016".
                    If osString.IndexOf("Windows 10") > -1 OrElse osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" 2016") > -1 Then
                        Return True
                    End If

                Case 28 ' Windows 10
                    If osString.IndexOf("Windows 10") > -1 Then
                        Return True
                    End If

                Case 29 ' Server 2016
                    If osString.IndexOf("Windows") > -1 AndAlso osString.IndexOf(" 2016") > -1 Then
                        Return True
                    End If
            End Select

        Catch ex As Exception
            ' A Nothing TargetOs throws at the first IndexOf and ends here, and the method then
            ' returns False.
            si.ProcessingUnit.Host.LogErrorMessage("Script Engine: Scripting Error OS Test: " + ex.Message)
        End Try

        Return False
    End Function
End Class
