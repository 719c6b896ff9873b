' PackedScript holds one automation script: header fields such as id, folder, name, permissions,
' type flags and license data live in private fields, and the script body lives in a DataSet with
' a one-row Scripts table and a ScriptSteps table holding one row per step. A script enters
' through InitializeScriptDataSet, CreatePackedScriptFromOldData, LoadFromDataRow or
' RetrieveFromXmlNode. Each path ends in EnsureDataSetsHaveCorrectColumns, so later readers can
' count on every column existing. It leaves as SQL text, as export XML, or as a compact XML node;
' the license XML and the dataset XML are passed through StringUtilities.GzipString and, for any
' license type other than Unlicensed, through EvvaLinHash.Encrypt with a key built from CdKey, so
' CdKey must be set before saving or loading a licensed script. ScriptStep gives a detached, typed
' view of step rows, and DoComparison and LegacyDoComparison evaluate the numeric comparer codes
' that steps carry.
Imports System.Collections
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml


Public Class PackedScript
    ''' <summary>
    ''' Detached, typed copy of one ScriptSteps row, filled by GetScriptStepsForFunctionType;
    ''' setting its properties never writes back to the table, so edits must be pushed back through
    ''' AddScriptStep or the live table from GetScriptStepTable.
    ''' </summary>
    Public Class ScriptStep
        Implements ICloneable

        ''' <summary>
        ''' Holds the step's Action column value, meant to be one of FunctionTypes (1 initial check,
        ''' 2 then section, 3 else section); it is a plain Integer, so nothing stops an out-of-range
        ''' value.
        ''' </summary>
        Private _FunctionType As Integer
        ''' <summary>
        ''' Holds a FunctionIdentifiers value; ToString picks its summary text by this number, and
        ''' the static name and description lookups take the same numbering.
        ''' </summary>
        Private _FunctionId As Integer
        ''' <summary>
        ''' The meaning of the five parameter strings depends on FunctionId; for example ToString
        ''' shows ParamThree as the target variable of VariableSet, and reads ParamOne of
        ''' ScriptStringFunctions as a numeric operation code.
        ''' </summary>
        Private _ParamOne As String
        Private _ParamTwo As String
        Private _ParamThree As String
        Private _ParamFour As String
        Private _ParamFive As String
        ''' <summary>
        ''' Taken from the Sort column, with 0 when that cell is DBNull.
        ''' </summary>
        Private _SortOrder As Integer
        ''' <summary>
        ''' Taken from the integer Continue column through CBool, so any nonzero value means True
        ''' and DBNull means False.
        ''' </summary>
        Private _ContinueOnFailure As Boolean
        ''' <summary>
        ''' Taken from the OsLimit column, with 0 when that cell is DBNull.
        ''' </summary>
        Private _OsLimit As Integer
        ''' <summary>
        ''' Taken from the Indentation column through GetIndentationValue, so a missing, blank or
        ''' non-numeric cell gives 0.
        ''' </summary>
        Private _IndentationCount As Integer
        ''' <summary>
        ''' Shared by every ScriptStep and built lazily on the first call to IsFunctionInitialCheck;
        ''' it stays Nothing until then.
        ''' </summary>
        Private Shared _knownInitialCheckIdentifiers As List(Of FunctionIdentifiers) = Nothing

        Public Property FunctionType As Integer
            Get
                Return _FunctionType
            End Get
            Set(ByVal value As Integer)
                _FunctionType = value
            End Set
        End Property
        Public Property FunctionId As Integer
            Get
                Return _FunctionId
            End Get
            Set(ByVal value As Integer)
                _FunctionId = value
            End Set
        End Property
        Public Property ParamOne As String
            Get
                Return _ParamOne
            End Get
            Set(ByVal value As String)
                _ParamOne = value
            End Set
        End Property
        Public Property ParamTwo As String
            Get
                Return _ParamTwo
            End Get
            Set(ByVal value As String)
                _ParamTwo = value
            End Set
        End Property
        Public Property ParamThree As String
            Get
                Return _ParamThree
            End Get
            Set(ByVal value As String)
                _ParamThree = value
            End Set
        End Property
        Public Property ParamFour As String
            Get
                Return _ParamFour
            End Get
            Set(ByVal value As String)
                _ParamFour = value
            End Set
        End Property
        Public Property ParamFive As String
            Get
                Return _ParamFive
            End Get
            Set(ByVal value As String)
                _ParamFive = value
            End Set
        End Property
        Public Property SortOrder As Integer
            Get
                Return _SortOrder
            End Get
            Set(ByVal value As Integer)
                _SortOrder = value
            End Set
        End Property
        Public Property ContinueOnFailure As Boolean
            Get
                Return _ContinueOnFailure
            End Get
            Set(ByVal value As Boolean)
                _ContinueOnFailure = value
            End Set
        End Property
        Public Property OsLimit As Integer
            Get
                Return _OsLimit
            End Get
            Set(ByVal value As Integer)
                _OsLimit = value
            End Set
        End Property
        Public Property IndentationCount As Integer
            Get
                Return _IndentationCount
            End Get
            Set(ByVal value As Integer)
                _IndentationCount = value
            End Set
        End Property

        ''' <summary>
        ''' Sets only the five parameter strings to empty strings, not Nothing; FunctionId,
        ''' FunctionType, sort order, continue flag, OS limit and indentation keep their values.
        ''' </summary>
        Public Sub ResetStepParameters()
            Me.ParamOne = ""
            Me.ParamTwo = ""
            Me.ParamThree = ""
            Me.ParamFour = ""
            Me.ParamFive = ""
        End Sub

        ''' <summary>
        ''' Maps a function code to a display name for only the identifiers listed; any other code,
        ''' even a valid enum member such as ProcessExecute (15), yields "Invalid Function Code:
        ''' 15". InitialVariableCheck (5) and VariableCheck (70) both give "Variable Check", so the
        ''' name alone cannot tell the two apart.
        ''' </summary>
        Public Shared Function GetFunctionName(ByVal functionCode As Integer) As String
            ' The Integer argument is compared with enum members by their underlying Integer
            ' values, so callers may pass either a raw stored number or a FunctionIdentifiers
            ' value.
            Select Case functionCode
                Case FunctionIdentifiers.InitialVariableCheck
                    Return "Variable Check"
                Case FunctionIdentifiers.InitialFileCheck
                    Return "File Check"
                Case FunctionIdentifiers.ProcessKill
                    Return "Process Kill"
                Case FunctionIdentifiers.FileDelete
                    Return "File Delete"
                Case FunctionIdentifiers.Shell
                    Return "Shell"
                Case FunctionIdentifiers.VariableSet
                    Return "Variable Set"
                Case FunctionIdentifiers.RegistrySetValue
                    Return "Registry Set Value"
                Case FunctionIdentifiers.FileDownloadUrlSite
                    Return "Download File"
                Case FunctionIdentifiers.ScriptLogMessage
                    Return "Script Log Message"
                Case FunctionIdentifiers.VariableCheck
                    Return "Variable Check"
                Case FunctionIdentifiers.FileWriteText
                    Return "File Write Text"
                Case FunctionIdentifiers.ScriptMath
                    Return "Script Math"
                Case FunctionIdentifiers.ScriptRegex
                    Return "Script Regex"
                Case FunctionIdentifiers.IfFileCheck
                    Return "IF File Check"
                Case FunctionIdentifiers.ScriptGoto
                    Return "Script Goto"
                Case FunctionIdentifiers.ScriptNote
                    Return "Script Note"
                Case FunctionIdentifiers.ScriptStringFunctions
                    Return "Script String Functions"
                Case FunctionIdentifiers.MatchGoto
                    Return "Match Goto"
                Case FunctionIdentifiers.ScriptExitWithError
                    Return "Exit With Error"
                Case FunctionIdentifiers.GenerateRandomPassword
                    Return "Generate Random Password"
                Case FunctionIdentifiers.ExecuteScript
                    Return "Execute Script"
                Case FunctionIdentifiers.ScriptCall
                    Return "Script Call"
                Case FunctionIdentifiers.ScriptReturn
                    Return "Script Return"
                Case Else
                    Return String.Format("Invalid Function Code: {0}", functionCode)
            End Select

        End Function

        ''' <summary>
        ''' Covers a different set of codes from GetFunctionName: it describes ScriptSleep but none
        ''' of the initial checks, so InitialFileCheck (7) returns "Invalid Function Code to
        ''' describe: 7" here while it has a name there.
        ''' </summary>
        Public Shared Function GetFunctionDescription(ByVal functionCode As Integer) As String
            Select Case functionCode
                Case FunctionIdentifiers.ProcessKill
                    Return "End Process on currently targeted computer."
                Case FunctionIdentifiers.FileDelete
                    Return "Delete file on targeted computer."
                Case FunctionIdentifiers.Shell
                    Return "Execute shell commands in the background, using CMD.exe to run them. Result is stored in %shellresult%."
                Case FunctionIdentifiers.VariableSet
                    Return "Set a script variable."
                Case FunctionIdentifiers.ScriptSleep
                    Return "Pause the script and wait for a couple of seconds"
                Case FunctionIdentifiers.RegistrySetValue
                    Return "Write a registry value."
                Case FunctionIdentifiers.FileDownloadUrlSite
                    Return "Download file from an external site and save it to a local file."
                Case FunctionIdentifiers.ScriptLogMessage
                    Return "Writes an informational entry to the script log."
                Case FunctionIdentifiers.VariableCheck
                    Return "Compares a variable to the specified data and skips if the result is TRUE."
                Case FunctionIdentifiers.FileWriteText
                    Return "Save text to a file on the target computer."
                Case FunctionIdentifiers.ScriptMath
                    Return "Performs basic Math on the values and stores the result in %mathresult% and the named variable."
                Case FunctionIdentifiers.ScriptRegex
                    Return "Performs regular expression parsing for the given value and stores the result in %regexresult% and the named variable."
                Case FunctionIdentifiers.IfFileCheck
                    Return "Check if the file exists or does not exist."
                Case FunctionIdentifiers.ScriptGoto
                    Return "Skips steps either forward or backward."
                Case FunctionIdentifiers.ScriptNote
                    Return "Adds a remark to the script and will not be executed."
                Case FunctionIdentifiers.ScriptStringFunctions
                    Return "Manipulates string and stores result in %stringresult%"
                Case FunctionIdentifiers.MatchGoto
                    Return "Go to different labels depending on the given value."
                Case FunctionIdentifiers.ScriptExitWithError
                    Return "Exits the script and sets the failure status in the logs. All normal script exits and ends exit with success status."
                Case FunctionIdentifiers.GenerateRandomPassword
                    Return "Generates a random password based on the given parameters. Sets %randompassword% variable."
                Case FunctionIdentifiers.ExecuteScript
                    Return "Executes a script and stores the script in %invokedscript%, stores the script result in the named variable."
                Case FunctionIdentifiers.ScriptCall
                    Return "Jumps to label and returns."
                Case FunctionIdentifiers.ScriptReturn
                    Return "Returns to the last script function call function executed."
                Case Else
                    Return String.Format("Invalid Function Code to describe: {0}", functionCode)
            End Select
        End Function


        ''' <summary>
        ''' Builds a one-line summary from FunctionId and the parameter strings. The surrounding Try
        ''' turns any exception into "Erroneous Step Code" text, so a malformed step shows up as
        ''' text in a list instead of throwing from ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                Select Case Me.FunctionId
                    Case FunctionIdentifiers.InitialIfTrue
                        Return "If True"
                    Case FunctionIdentifiers.ProcessKill
                        Return String.Format("Terminate Process {0}", Me.ParamOne)
                    Case FunctionIdentifiers.FileDelete
                        Return String.Format("Delete file {0}", Me.ParamOne)
                    Case FunctionIdentifiers.Shell
                        Return String.Format("Command Line Execute: {0}", Me.ParamOne)
                    Case FunctionIdentifiers.VariableSet
                        ' The target variable name from ParamThree is shown between @ signs, the
                        ' same delimiter style as the SV_ constants.
                        Return String.Format("Get Value and store in @{0}@", Me.ParamThree)
                    Case FunctionIdentifiers.RegistrySetValue
                        Return String.Format("Set Registry {0} to {1}", Me.ParamOne, Me.ParamTwo)
                    Case FunctionIdentifiers.FileDownloadUrlSite
                        Return String.Format("Download from {0} and store as {1}", Me.ParamOne, Me.ParamTwo)
                    Case FunctionIdentifiers.ScriptLogMessage
                        Return String.Format("Add Log Message: {0}", Me.ParamOne)
                    Case FunctionIdentifiers.FileWriteText
                        ' The placeholders are swapped so the text (ParamTwo) comes first:
                        ' ParamOne "c:\a.txt" and ParamTwo "hi" give "Write hi to file c:\a.txt".
                        Return String.Format("Write {1} to file {0}", Me.ParamOne, Me.ParamTwo)
                    Case FunctionIdentifiers.VariableCheck
                        ' ParamTwo is not part of this summary; only ParamOne, ParamThree and
                        ' ParamFour are shown.
                        Return String.Format("Compare {0} against {1} and jump to  {2} if true", Me.ParamOne, Me.ParamThree, Me.ParamFour)
                    Case FunctionIdentifiers.IfFileCheck
                        Return String.Format("Check for existence of file {0}", Me.ParamOne)
                    Case FunctionIdentifiers.ScriptGoto
                        Return String.Format("Jump to script note label [{0}]", Me.ParamOne)
                    Case FunctionIdentifiers.ScriptNote
                        Return String.Format("Script Note: {0}", Me.ParamOne)
                    Case FunctionIdentifiers.ScriptStringFunctions
                        ' ParamOne must be numeric text: "3" with ParamTwo "%name%" gives "%name%
                        ' To Upper Case", "2.6" rounds through CInt to 3, "40" falls to "Invalid
                        ' step", and a blank or non-numeric ParamOne makes CInt throw, which the
                        ' Catch below turns into the "Erroneous Step Code" text.
                        Select Case CInt(Me.ParamOne)
                            Case 0
                                Return "Left " & Me.ParamTwo
                            Case 1
                                Return "Right " & Me.ParamTwo
                            Case 2
                                Return "Mid " & Me.ParamTwo
                            Case 3
                                Return Me.ParamTwo & " To Upper Case"
                            Case 4
                                Return Me.ParamTwo & " To Lower Case"
                            Case 5
                                Return "Reverse " & Me.ParamTwo
                            Case 6
                                Return "Trim " & Me.ParamTwo
                            Case 7
                                Return "First Index in " & Me.ParamTwo
                            Case 8
                                Return "Last Index in " & Me.ParamTwo
                            Case 9
                                Return "Replace " & Me.ParamTwo
                            Case 10
                                Return "Insert Into " & Me.ParamTwo
                            Case 11
                                Return "URL Encode " & Me.ParamTwo
                            Case 12
                                Return "URL Decode " & Me.ParamTwo
                            Case 13
                                Return "HTML Encode " & Me.ParamTwo
                            Case 14
                                Return "HTML Decode " & Me.ParamTwo
                            Case 15
                                Return "MySQL Encode " & Me.ParamTwo
                            Case 16
                                Return "Encrypt " & Me.ParamTwo
                            Case 17
                                Return "Decrypt " & Me.ParamTwo
                            Case 18
                                Return "Pipe Encode " & Me.ParamTwo
                            Case 19
                                Return "Pipe Decode " & Me.ParamTwo
                            Case 20
                                Return "Encrypt V2 " & Me.ParamTwo
                            Case 21
                                Return "Decrypt V2 " & Me.ParamTwo
                            Case 22
                                Return "Find by Delimeter " & Me.ParamTwo
                            Case Else
                                Return "Invalid step"
                        End Select

                    Case FunctionIdentifiers.MatchGoto
                        Return String.Format("Match On {0}", Me.ParamOne)
                    ' Exit-with-error and return steps carry no parameters worth showing, so their
                    ' summary is empty.
                    Case FunctionIdentifiers.ScriptExitWithError
                        Return ""
                    Case FunctionIdentifiers.GenerateRandomPassword
                        Return String.Format("Create random password between {0} and {1} characters", Me.ParamOne, Me.ParamTwo)
                    Case FunctionIdentifiers.ExecuteScript
                        Return String.Format("Create Local file {0} and execute", Me.ParamThree)
                    Case FunctionIdentifiers.ScriptCall
                        Return String.Format("Briefly jump to label {0} ", Me.ParamOne)
                    Case FunctionIdentifiers.ScriptReturn
                        Return ""
                    ' Every identifier not listed, including each initial check other than
                    ' InitialIfTrue, gives "Invalid Step Code: n" rather than an exception.
                    Case Else
                        Return String.Format("Invalid Step Code: {0}", Me.FunctionId)
                End Select
            Catch xc As Exception
                ' The exception message is appended after the code, e.g. "Erroneous Step Code: 171
                ' " followed by the conversion error text.
                Return String.Format("Erroneous Step Code: {0} {1}", Me.FunctionId, xc.Message)
            End Try
        End Function


        ''' <summary>
        ''' Returns True only for InitialIfTrue (1), InitialVariableCheck (5) and InitialFileCheck
        ''' (7). Other identifiers whose names start with Initial, such as InitialFileCompare (213),
        ''' return False. The list is built on the first call and then reused for every later call.
        ''' </summary>
        Public Shared Function IsFunctionInitialCheck(ByVal testFunctionId As FunctionIdentifiers) As Boolean
            If _knownInitialCheckIdentifiers Is Nothing Then
                _knownInitialCheckIdentifiers = New List(Of FunctionIdentifiers)
                _knownInitialCheckIdentifiers.Add(FunctionIdentifiers.InitialIfTrue)
                _knownInitialCheckIdentifiers.Add(FunctionIdentifiers.InitialVariableCheck)
                _knownInitialCheckIdentifiers.Add(FunctionIdentifiers.InitialFileCheck)
            End If
            Return _knownInitialCheckIdentifiers.Contains(testFunctionId)
        End Function

        ''' <summary>
        ''' Copies all eleven instance fields into a new ScriptStep. The parameters are immutable
        ''' strings, so sharing their references behaves the same as copying them, and changing the
        ''' clone never affects the source.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim c As New ScriptStep
            c.FunctionId = Me.FunctionId
            c.ParamOne = Me.ParamOne
            c.ParamTwo = Me.ParamTwo
            c.ParamThree = Me.ParamThree
            c.ParamFour = Me.ParamFour
            c.ParamFive = Me.ParamFive
            c.ContinueOnFailure = Me.ContinueOnFailure
            c.OsLimit = Me.OsLimit
            c.IndentationCount = Me.IndentationCount
            c.SortOrder = Me.SortOrder
            c.FunctionType = Me.FunctionType
            Return c
        End Function
    End Class

    ''' <summary>
    ''' Element names of the license XML that GetLicenseXmlString writes and ReadLicenseNodes reads;
    ''' LicenseRootNode doubles as the name of the row column that LoadFromDataRow decodes for
    ''' license data.
    ''' </summary>
    Const LicenseRootNode As String = "LicenseData"
    Const LicenseNodeType As String = "Type"
    Const LicenseNodeRunCounter As String = "RunCounter"
    Const LicenseNodeExpireDate As String = "ExpireDate"
    Const LicenseNodeScriptVersion As String = "ScriptVersion"
    Const LicenseNodeScriptGuid As String = "ScriptGuid"
    ''' <summary>
    ''' Names of the dataset table that holds the single script row and of that row's columns; the
    ''' table-backed properties reach the columns only through these names.
    ''' </summary>
    Const ScriptTableName As String = "Scripts"
    Const ScriptTableExtradDataFields As String = "ExtraDataFields"
    Const ScriptTableParameters As String = "Parameters"
    Const ScriptTableGlobals As String = "Globals"
    Const ScriptTableScriptVersion As String = "ScriptVersion"
    Const ScriptTableScriptGuid As String = "ScriptGuid"
    ''' <summary>
    ''' Column names of the ScriptSteps table; they are public because filter strings passed to
    ''' DoFunctionSearch must use them, as GetScriptStepsForFunctionType does with "Action".
    ''' </summary>
    Public Const ScriptStepsTableName As String = "ScriptSteps"
    Public Const ScriptStepsTableAction As String = "Action"
    Public Const ScriptStepsTableFunctionId As String = "FunctionId"
    Public Const ScriptStepsTableParamOne As String = "Param1"
    Public Const ScriptStepsTableParamTwo As String = "Param2"
    Public Const ScriptStepsTableParamThree As String = "Param3"
    Public Const ScriptStepsTableParamFour As String = "Param4"
    Public Const ScriptStepsTableParamFive As String = "Param5"
    Public Const ScriptStepsTableParamSort As String = "Sort"
    Public Const ScriptStepsTableParamContinue As String = "Continue"
    Public Const ScriptStepsTableParamOsLimit As String = "OsLimit"
    Public Const ScriptStepsTableIndentation As String = "Indentation"


    Public Const CommandOverrideNone As Integer = 0
    Public Const CommandOverrideSuccess As Integer = 1
    Public Const CommandOverrideFailure As Integer = 2

    ''' <summary>
    ''' &amp;H80000000 as an Integer is the sign bit, so this constant equals Integer.MinValue
    ''' (-2147483648) and any value carrying it is negative; test it with a bitwise And, not with a
    ''' greater-than comparison.
    ''' </summary>
    Public Const DISABLED_SCRIPT_FLAG As Integer = &H80000000

    ''' <summary>
    ''' Values stored in the Action column of each step; GetScriptStepsForFunctionType filters rows
    ''' by these numbers.
    ''' </summary>
    Public Enum FunctionTypes
        InitialCheck = 1
        ThenSection = 2
        ElseSection = 3
    End Enum


    ''' <summary>
    ''' Saving and exporting encrypt whenever the type is not Unlicensed (1), so Unknown (0) is
    ''' encrypted too; a fresh instance starts at 0 until InitializeScriptDataSet sets it to
    ''' Unlicensed.
    ''' </summary>
    Public Enum LicenseTypes
        Unknown = 0
        Unlicensed = 1
        FullyLicensed = 2
        TrialByCounter = 3
        TrialByExpirationDate = 4
    End Enum

    ''' <summary>
    ''' These numbers are persisted in the FunctionId column of saved scripts, so existing members
    ''' must keep their values; the numbering has gaps at 38, 112, 145 and 232 to 234.
    ''' </summary>
    Public Enum FunctionIdentifiers
        InitialIfTrue = 1
        EvvaLinCommand = 2
        InitialProcessExists = 3
        InitialRegistryCheck = 4
        InitialVariableCheck = 5
        InitialServiceIsRunningCheck = 6
        InitialFileCheck = 7
        InitialConsoleLoggedOn = 8
        InitialUserResponse = 9
        InitialINIFileCheck = 10
        InitialSQLDataCheck = 11
        ProcessKill = 12
        FileDelete = 13
        RegistryDeleteKey = 14
        ProcessExecute = 15
        Shell = 16
        ScriptRun = 17
        FileUpload = 18
        FileDownloadUrlSite = 19
        VariableSet = 20
        ScriptSleep = 21
        Reboot = 22
        FileRename = 23
        Email = 24
        ConsoleShowMessage = 25
        ConsoleOpenBrowser = 26
        RegistrySetValue = 27
        FileDownload = 28
        ScriptLogMessage = 29
        ConsoleLogoffUser = 30
        EvvaLinFasTalk = 31
        PrinterSetDefault = 32
        PrinterClearQueue = 33
        FileCopy = 34
        ServiceStart = 35
        ServiceStop = 36
        ConsoleScreenCapture = 37
        DiskDefrag = 39
        DiskCheck = 40
        PerformanceCounterGet = 41
        ConsoleExecute = 42
        ShareCreate = 43
        ShareDelete = 44
        ResendErrorLogs = 45
        TicketCreate = 46
        LTServerCreateAlert = 47
        EmailAlerts = 48
        ResendEventLogs = 49
        ResendHardware = 50
        ResendProcessList = 51
        ResendAutostartupList = 52
        ResendDriveInfo = 53
        ResendSoftware = 54
        ResendConfig = 55
        ResendServiceList = 56
        ResendPrinters = 57
        NetWakeOnLan = 58
        InitialPerformanceCounter = 59
        InitialSmartAttributes = 60
        InitialDriveStatus = 61
        InitialSoftwareInstalled = 62
        InitialPatchInstalled = 63
        InitialAutoStartupCheck = 64
        InitialEventLogCheck = 65
        OfflineBackup = 66
        SqlExecute = 67
        InitialToolInstalledCheck = 68
        ToolInstall = 69
        VariableCheck = 70
        InitialNewUnassignedTicketCheck = 71
        TicketAssign = 72
        LTServerExecute = 73
        DiskCleanup = 74
        LTServerWriteToFile = 75
        LTServerNetSend = 76
        LTServerVoiceMessage = 77
        LTServerPagerMessage = 78
        LTServerSendFax = 79
        ExtraDataSetValue = 80
        NetGetSnmp = 81
        FileZip = 82
        AddUserAccount = 83
        NetTftpSend = 84
        PlaySound = 85
        NetRenewIp = 86
        NetPing = 87
        NetIpConfig = 88
        NetDNSLookup = 89
        FileWriteText = 90
        NetGetIPPort = 91
        ScriptForEach = 92
        ReportEmail = 93
        ReportPrint = 94
        InitialExtraDataCheck = 95
        ScriptStateClear = 96
        ScriptStateSave = 97
        ScriptStateGet = 98
        ScriptStatsClear = 99
        ScriptStatsSave = 100
        ScriptMath = 101
        ScriptRegex = 102
        ExtraDataGetValue = 103
        TicketCombine = 104
        TicketFinish = 105
        TicketStall = 106
        TicketOpen = 107
        TicketComment = 108
        ShellEnhanced = 109
        IfProcessExists = 110
        IfRegistryCheck = 111
        IfServiceIsRunning = 113
        IfFileCheck = 114
        IfConsoleLoggedOn = 115
        IfUserResponse = 116
        IfSqlDataCheck = 117
        IfSmartAttribute = 118
        IfDriveStatus = 119
        IfSoftwareInstalled = 120
        IfPatchedInstalled = 121
        IfAutoStartupCheck = 122
        IfToolInstalled = 123
        IfNewUnassignedTicket = 124
        ProcessExecuteAsAdmin = 125
        ShellAsAdmin = 126
        ProcessExecuteAsUser = 127
        ShellAsUser = 128
        ScriptGoto = 129
        InitialGroupMemberCheck = 130
        IfGroupMember = 131
        PatchInstallAll = 132
        WindowsUpdateSetting = 133
        TicketAddTime = 134
        PowershellCommand = 135
        PatchApprove = 136
        LTServerRecordStat = 137
        EvvaLinSendMessageToComputer = 138
        ScriptNote = 139
        IfTicketStatus = 140
        InitialIfTicketStatus = 141
        TicketReadingView = 142
        TicketUpdate = 143
        TicketElevate = 144
        ScriptForEachSql = 146
        EvvaLinProbeControl = 147
        ResendSystemInformation = 148
        ResendNetworkInformation = 149
        ServiceStartupControl = 150
        NetSetSnmp = 151
        ResendPatchInformation = 152
        PatchInstall = 153
        FolderCreate = 154
        FolderCreateAsAdmin = 155
        FolderCreateAsUser = 156
        FolderMove = 157
        FolderMoveAsAdmin = 158
        FolderMoveAsUser = 159
        FolderDelete = 160
        FolderDeleteAsAdmin = 161
        FolderDeleteAsUser = 162
        FileDeleteAsAdmin = 163
        FileDeleteAsUser = 164
        FileRenameAsAdmin = 165
        FileRenameAsUser = 166
        FileCopyAsAdmin = 167
        FileCopyAsUser = 168
        ConsoleShell = 169
        ConsoleRegistryRead = 170
        ScriptStringFunctions = 171
        SQLGetValue = 172
        TelnetOpenConnection = 173
        TelnetSendRaw = 174
        TelnetSendSecure = 175
        TelnetCloseConnection = 176
        SSHOpenConnection = 177
        SSHSendRaw = 178
        SSHSendSecure = 179
        SSHCloseConnection = 180
        LTServerShellExecute = 181
        LTServerDownloadToServer = 182
        LTServerCallAlertTemplate = 183
        MatchGoto = 184
        FileBITSDownload = 185
        VirusScan = 186
        VirusDefinitionUpdate = 187
        RebootToSafemode = 188
        RebootToCommandPrompt = 189
        Hibernate = 190
        Suspend = 191
        RebootForced = 192
        EvvaLinAgentUninstall = 193
        EvvaLinAgentUpdate = 194
        LTServerAlertDelete = 195
        SQLGetDataSet = 196
        SQLFetchDataSetRow = 197
        ResendEverything = 198
        ScriptStatsGet = 199
        FileDownloadForced = 200
        FileDownloadURLForced = 201
        TicketAttachFile = 202
        PowershellCommandAsAdmin = 203
        MobileDeviceLock = 204
        MobileDeviceWipe = 205
        MobileResetPassword = 206
        MobileSetNewPassword = 207
        MobileRequireNewPassword = 208
        MobileGenericCommand = 209
        MobileSetRoaming = 210
        EvvaLinPluginAlert = 211
        IfFileCompare = 212
        InitialFileCompare = 213
        BulkRegistryWrite = 214
        ScriptExitWithError = 215
        InitialTemplatePropertyCheck = 216
        TemplatePropertyGetValue = 217
        EvvaLinLicenseRetrieve = 218
        EvvaLinLicenseDeactivate = 219
        InitialPluginEnabledCheck = 220
        InitialPluginAgentCommandAvailable = 221
        InitialPluginServerFunctionAvailable = 222
        PluginServerFunction = 223
        PluginAgentCommand = 224
        IfPluginEnabled = 225
        IfPluginAgentCommandAvailable = 226
        IfPluginServerFunctionAvailable = 227
        MaintenanceModeStart = 228
        MaintenanceModeEnd = 229
        EmailLoadAttachment = 230
        GenerateRandomPassword = 231
        ExecuteScript = 235
        InitialRoleDetected = 236
        IfRoleDetected = 237
        ScriptCall = 238
        ScriptReturn = 239
        CheckConnectivity = 240
        NetworkDeviceGetSnmpOID = 241
        NetworkDeviceSetSnmpOID = 242
        NetworkDeviceSshOpen = 243
        NetworkDeviceSshClose = 244
        NetworkDeviceSshSendRaw = 245
        NetworkDeviceSshSendSecure = 246
        NetworkDeviceTelnetOpen = 247
        NetworkDeviceTelnetClose = 248
        NetworkDeviceTelnetSendRaw = 249
        NetworkDeviceTelnetSendSecure = 250
        ScriptForEachComputer = 251
        NetworkDeviceTicketCreate = 252
        IfNetworkDeviceGroupMember = 253
        InitialNetworkDeviceGroupMemberCheck = 254
        IfContactGroupMember = 255
        InitialContactGroupMemberCheck = 256
        SetResumeState = 257
    End Enum

    ''' <summary>
    ''' Bit values combined into _scriptFlags; each Is... flag property sets or clears exactly one
    ''' bit, and AddScriptStep sets UserResponse on its own. Example: an offline mobile script
    ''' stores 1 Or 32 = 33.
    ''' </summary>
    Public Enum ScriptFlags
        Offline = 1
        IgnoreForMobile = 2
        PublicShareable = 4
        UserResponse = 8
        SystemScript = 16
        MobileScript = 32
        NetworkDeviceScript = 64
        ContactBasedScript = 128
    End Enum

    ''' <summary>
    ''' Names of percent-delimited script variables; GetFunctionDescription refers to some of them,
    ''' such as %shellresult% and %mathresult%.
    ''' </summary>
    Public Const IV_ALERT_ID As String = "%alertid%"
    Public Const IV_ATTACHMENT_ID As String = "%attachmentid%"
    Public Const IV_AUTOSTARTUP_VALUE As String = "%autostartupvalue%"
    Public Const IV_BACKUP_PASS As String = "%backuppass%"
    Public Const IV_BACKUP_SERVER As String = "%backupserver%"
    Public Const IV_BACKUP_SIZE As String = "%backupsize%"
    Public Const IV_BACKUP_USER As String = "%backupuser%"
    Public Const IV_BITS_RESULT As String = "%bitsresult%"
    Public Const IV_CLIENT_ID As String = "%clientid%"
    Public Const IV_CLIENT_NAME As String = "%clientname%"
    Public Const IV_COMPUTER_CONTACT_ID As String = "%computercontactid%"
    Public Const IV_COMPUTER_ID As String = "%computerid%"
    Public Const IV_COMPUTER_NAME As String = "%computername%"
    Public Const IV_CONSOLE_NUMBER As String = "%consolenumber%"
    Public Const IV_CONSOLE_USER As String = "%consoleuser%"
    Public Const IV_DNS_RESULT As String = "%dnsresult%"
    Public Const IV_DRIVE_LETTER As String = "%driveletter%"
    Public Const IV_ERROR_LEVEL As String = "%errorlevel%"
    Public Const IV_EVENT_LOG_MESSAGE As String = "%eventlogmessage%"
    Public Const IV_EXECUTE_RESULT As String = "%executeresult%"
    Public Const IV_HOTFIX_INSTALL_DATE As String = "%hotfixinstalldate%"
    Public Const IV_HOTFIX_RESULT As String = "%hotfixresult%"
    Public Const IV_INI_RESULT As String = "%iniresult%"
    Public Const IV_INVOKED_SCRIPT As String = "%invokedscript%"
    Public Const IV_IPCONFIG_RESULT As String = "%ipconfigresult%"
    Public Const IV_INSTALL_VERSION As String = "%installversion%"
    Public Const IV_LAST_COMMAND_RESULT As String = "%evvalincommandresult%"
    Public Const IV_LAST_COMMAND_ID As String = "%lastcmdid%"
    Public Const IV_LAST_COMMAND_OUTPUT As String = "%lastcmdoutput%"
    Public Const IV_LAST_COMMAND_STATUS As String = "%lastcmdstatus%"
    Public Const IV_LAST_ERROR_CODE As String = "%lasterrorcode%"
    Public Const IV_LAST_ERROR_MESSAGE As String = "%lasterrormessage%"
    Public Const IV_LAST_FAILED_FUNCTION_ID As String = "%lastfailfunc%"
    Public Const IV_LAST_FAILED_PARAMETERS As String = "%lastfailparam%"
    Public Const IV_LICENSE_SUCCESS As String = "%licensesuccess%"
    Public Const IV_LOCATION_CONTACT_ID As String = "%locationcontactid%"
    Public Const IV_LOCATION_ID As String = "%locationid%"
    Public Const IV_MATH_RESULT As String = "%mathresult%"
    Public Const IV_MSG_RESULT As String = "%msgresult%"
    Public Const IV_OBTAINED_LICENSE As String = "%obtainedlicense%"
    Public Const IV_OBTAINED_LICENSE_ID As String = "%obtainedlicenseid%"
    Public Const IV_OS As String = "%os%"
    Public Const IV_PAGER_RESULT As String = "%pagerresult%"
    Public Const IV_PATCH_RESULT As String = "%patchresult%"
    Public Const IV_PERF_RESULT As String = "%perfresult%"
    Public Const IV_PING_RESULT As String = "%pingresult%"
    Public Const IV_PLUGIN_ALERT_RESULT As String = "%pluginalertresult%"
    Public Const IV_PLUGIN_COMMAND_RESULT As String = "%plugincommandresults%"
    Public Const IV_PLUGIN_RESULT As String = "%pluginresults%"
    Public Const IV_PORT_RESULT As String = "%portresult%"
    Public Const IV_POWERSHELL_RESULT As String = "%powershellresult%"
    Public Const IV_PROCESS_ID As String = "%processid%"
    Public Const IV_RAISE_ALERT_RESULT As String = "%RaiseAlertUsingTemplateResult%"
    Public Const IV_RANDOM_PASSWORD_ERROR As String = "%randompassworderror%"
    Public Const IV_RANDOM_PASSWORD_LENGTH As String = "%randompasswordlength%"
    Public Const IV_RANDOM_PASSWORD As String = "%randompassword%"
    Public Const IV_REGEX_RESULT As String = "%regexresult%"
    Public Const IV_REGEX_CONSOLE_RESULT As String = "%regresult%"
    Public Const IV_REGISTRY_RESULT As String = "%registryresult%"
    Public Const IV_REGISTRY_VALUE As String = "%registryvalue%"
    Public Const IV_SERVICE_NAME As String = "%servicename%"
    Public Const IV_SCAN_RESULT As String = "%scanresult%"
    Public Const IV_SCRIPT_ID As String = "%scriptid%"
    Public Const IV_SCRIPT_DEPTH As String = "%scriptdepth%"
    Public Const IV_SCRIPT_RESULT As String = "%scriptresult%"
    Public Const IV_SCRIPT_RESUME_COUNT As String = "%scriptresumecount%"
    Public Const IV_SCRIPT_RESUME_STATE As String = "%scriptresumestate"
    Public Const IV_SCRIPT_STEP As String = "%scriptstep%"
    Public Const IV_SCRIPT_STEP_COUNTER As String = "%scriptstepcounter%"
    Public Const IV_SCRIPT_TICKET_SUBJECT As String = "%scriptticketsubject%"
    Public Const IV_SCRIPT_TICKET_CATEGORY As String = "%scriptticketcategory%"
    Public Const IV_SCRIPT_TICKET_EMAIL As String = "%scriptticketemail%"
    Public Const IV_SCRIPT_VERBOSITY As String = "%scriptverbosity%"
    Public Const IV_SHELL_RESULT As String = "%shellresult%"
    Public Const IV_SMART_ATTRIBUTE_ID As String = "%smartattributeid%"
    Public Const IV_SMART_RESULT As String = "%smartresult%"
    Public Const IV_SNMP_RESULT As String = "%snmpresult%"
    Public Const IV_SOFTWARE_LOCATION As String = "%softwarelocation%"
    Public Const IV_SQL_DATASET As String = "%sqldataset%"
    Public Const IV_SQL_DATASET_ROWCOUNT As String = "%sqldatasetrowcount%"
    Public Const IV_SQL_RESULT As String = "%sqlresult%"
    Public Const IV_SSH_RESULT As String = "%sshresult%"
    Public Const IV_SSH_SESSION_ID As String = "%sshsessionid%"
    Public Const IV_SSH_SUCCESS As String = "%sshsuccess%"
    Public Const IV_STATUS As String = "%status%"
    Public Const IV_STRING_RESULT As String = "%stringresult%"
    Public Const IV_SOFTWARE_DEFINTIION_GUID As String = "%softwaredefinitionguid%"
    Public Const IV_TELNET_RESULT As String = "%telnetresult%"
    Public Const IV_TELNET_SESSION_ID As String = "%telnetsessionid%"
    Public Const IV_TELNET_SUCCESS As String = "%telnetsuccess%"
    Public Const IV_TEMPLATE_PROPERTY_FOUND As String = "%templatepropertyfound%"
    Public Const IV_THREAD_ID As String = "%threadid%"
    Public Const IV_TICKET_CATEGORY As String = "%ticketcategory%"
    Public Const IV_TFTP_RESULT As String = "%tftpresult%"
    Public Const IV_TICKET_ID As String = "%ticketid%"
    Public Const IV_TICKET_READING_VIEW As String = "%ticketreadingview%"
    Public Const IV_UPLOADED_FILE As String = "%uploadedfile%"
    Public Const IV_UPDATE_RESULT As String = "%updateresult%"
    Public Const IV_USER_RESPONSE As String = "%userresponse%"
    Public Const IV_USER_RESULT As String = "%userresult%"
    Public Const IV_VIRUS_PROGRAM As String = "%virusprogram%"
    Public Const IV_VIRUS_PROGRAM_ARGS As String = "%virusprogramargs%"
    Public Const IV_VIRUS_UPDATE As String = "%virusupdate%"
    Public Const IV_VIRUS_INFECTION_CHECK As String = "%virusinfectioncheck%"
    Public Const IV_VIRUS_INFECTION_MATCH As String = "%virusinfectionmatch%"
    Public Const IV_VOICE_RESULT As String = "%voiceresult%"
    Public Const IV_WHEN As String = "%when%"
    Public Const IV_WINDOWS_UPDATE_RESULT As String = "%wupdateresult%"
    Public Const IV_ZIP_SIZE As String = "%zipsize%"
    Public Const IV_MAINTENANCEMODE_ID As String = "%maintenancemodeid%"
    ''' <summary>
    ''' Names of at-delimited script variables, the same delimiter style ScriptStep.ToString uses
    ''' when it shows a VariableSet target.
    ''' </summary>
    Public Const SV_COMPUTER_ID As String = "@computerid@"
    Public Const SV_CONTACT_ID As String = "@contactid@"
    Public Const SV_CLIENT_ID As String = "@clientid@"
    Public Const SV_DISABLE_RECURSION_CHECK As String = "@disablerecursioncheck@"
    Public Const SV_FINISHED_STATUS As String = "@finishstatus@"
    Public Const SV_LT_RUN_BY_USER As String = "@ltrunbyuser@"
    Public Const SV_LOCATION_ID As String = "@locationid@"
    Public Const SV_MOBILE_ID As String = "@mobileid@"
    Public Const SV_NETWORK_DEVICE_ID As String = "@networkdeviceid@"
    Public Const SV_TICKET_CREATION_CATEGORY As String = "@ticketcreationcategory@"
    Public Const SV_STATE_SCRIPT_ID As String = "@statescriptid@"
    Public Const SV_SCRIPT_ENGINE_ENABLE_LOGGER As String = "@scriptengineenablelogger@"

    ''' <summary>
    ''' LegacyDoComparison treats this text, after trimming, as "no value": Exists returns False for
    ''' " -9999 " and Missing returns True.
    ''' </summary>
    Public Const DATABASE_ERROR_STRING As String = "-9999"

    ''' <summary>
    ''' Maps the numeric comparer codes stored in steps to EvvaLinComparer.Comparers; codes 0 to 11
    ''' match the case numbers of LegacyDoComparison. The dictionary is shared and mutable, so an
    ''' entry added anywhere changes what DoComparison accepts for every caller.
    ''' </summary>
    Public Shared ComparerLookupDictionary As New Dictionary(Of Integer, EvvaLinComparer.Comparers) From {
        {0, EvvaLinComparer.Comparers.Exists},
        {1, EvvaLinComparer.Comparers.Missing},
        {2, EvvaLinComparer.Comparers.Equals},
        {3, EvvaLinComparer.Comparers.NotEquals},
        {4, EvvaLinComparer.Comparers.LessThan},
        {5, EvvaLinComparer.Comparers.LessThanOrEqual},
        {6, EvvaLinComparer.Comparers.GreaterThan},
        {7, EvvaLinComparer.Comparers.GreaterThanOrEqual},
        {8, EvvaLinComparer.Comparers.Contains},
        {9, EvvaLinComparer.Comparers.NotContains},
        {10, EvvaLinComparer.Comparers.InSet},
        {11, EvvaLinComparer.Comparers.NotInSet}
    }

    Public Const SCRIPT_GLOBAL_RESUME_UNLESS_DISABLED As Integer = 0
    Public Const SCRIPT_GLOBAL_RESUME_ONLY_IF_ENABLED As Integer = 1
    Public Const SCRIPT_GLOBAL_RESUME_STATE_NEVER As Integer = 2

    Public Const SCRIPT_RESUME_NEVER As Integer = 0
    Public Const SCRIPT_RESUME_RESUME_AT_STEP As Integer = 1
    Public Const SCRIPT_RESUME_ANYWHERE As Integer = 2

    ''' <summary>
    ''' Friend so other code in the assembly can reach the dataset; loaders replace the whole
    ''' DataSet, so _scriptTable and _scriptStepsTable must be fetched again after every
    ''' replacement, as each loader does.
    ''' </summary>
    Friend _sciptDataSet As DataSet = Nothing
    ''' <summary>
    ''' Every table-backed property reads and writes row 0 of this table only; any further rows are
    ''' ignored.
    ''' </summary>
    Private _scriptTable As DataTable = Nothing
    Private _scriptStepsTable As DataTable = Nothing

    ''' <summary>
    ''' -1 marks a script without a stored id; BuildLtScriptsInsertStatement leaves ScriptId out of
    ''' the INSERT whenever this is 0 or less.
    ''' </summary>
    Private _scriptId As Integer = -1
    Private _folderId As Integer = 0
    Private _scriptName As String = ""
    Private _scriptNotes As String = ""
    Private _editPermissions As String = ""
    Private _viewPermissions As String = ""
    Private _isComputerScript As Boolean = False
    Private _isLocationScript As Boolean = False
    Private _isMainteanceScript As Boolean = False
    Private _isFunctionScript As Boolean = False
    ''' <summary>
    ''' Header version kept apart from InternalScriptVersion, which lives in the dataset row;
    ''' CreatePackedScriptFromOldData copies one into the other.
    ''' </summary>
    Private _scriptVersion As Integer = 1
    Private _scriptGuid As String
    ''' <summary>
    ''' Bit set of ScriptFlags values, written unchanged into SQL text, export XML and the compact
    ''' XML node.
    ''' </summary>
    Private _scriptFlags As Integer = 0
    ''' <summary>
    ''' Starts as True, so IsEditable is False until RevertScriptEncodedColumn sees plain data.
    ''' </summary>
    Private _isEncrypted As Boolean = True

    Private _licenseType As Integer = 0
    Private _licenseRunCounter As Int64 = 0
    ''' <summary>
    ''' Set to the construction time unless license XML is read later.
    ''' </summary>
    Private _licenseExpirationDate As Date = Now
    Private _licenseScriptVersion As Int64 = 0
    Private _licenseScriptGuid As String = ""

    ''' <summary>
    ''' Source of EncryptKey; it can only be written, and a value shorter than 5 characters yields
    ''' no key at all.
    ''' </summary>
    Private _cdKey As String = ""

    Public WriteOnly Property CdKey As String
        Set(value As String)
            _cdKey = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 whenever the cell cannot be read as an Integer: DBNull turns into "" through
    ''' ToString and fails TryParse, text such as "x" fails TryParse, and a missing column throws
    ''' ArgumentException, which the empty Catch swallows. "3" gives 3.
    ''' </summary>
    Public Shared Function GetIndentationValue(ByVal argRow As DataRow) As Integer
        Dim indent As Integer = 0
        Try
            Integer.TryParse(argRow(ScriptStepsTableIndentation).ToString(), indent)
        Catch xc As Exception
        End Try
        Return indent
    End Function

    Public Property ScriptId As Integer
        Get
            Return _scriptId
        End Get
        Set(ByVal value As Integer)
            _scriptId = value
        End Set
    End Property

    Public Property FolderId As Integer
        Get
            Return _folderId
        End Get
        Set(ByVal value As Integer)
            _folderId = value
        End Set
    End Property

    Public Property ScriptName As String
        Get
            Return _scriptName
        End Get
        Set(ByVal value As String)
            _scriptName = value
        End Set
    End Property

    Public Property ScriptNotes As String
        Get
            Return _scriptNotes
        End Get
        Set(ByVal value As String)
            _scriptNotes = value
        End Set
    End Property

    Public Property EditPermissions As String
        Get
            Return _editPermissions
        End Get
        Set(ByVal value As String)
            _editPermissions = value
        End Set
    End Property

    Public Property ViewPermissions As String
        Get
            Return _viewPermissions
        End Get
        Set(ByVal value As String)
            _viewPermissions = value
        End Set
    End Property

    Public Property IsComputerScript As Boolean
        Get
            Return _isComputerScript
        End Get
        Set(ByVal value As Boolean)
            _isComputerScript = value
        End Set
    End Property

    ''' <summary>
    ''' Script flag that handles if script is a mobile script
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsMobileScript As Boolean
        Get
            ' Masking leaves an Integer, and If treats any nonzero value as True; with flags 33
            ' (Offline plus MobileScript), 33 And 32 = 32 gives True.
            Return If(_scriptFlags And PackedScript.ScriptFlags.MobileScript, True, False)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.MobileScript
            Else
                ' And Not clears only this bit: 33 And Not 32 = 1, which leaves Offline set.
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.MobileScript
            End If
        End Set
    End Property

    ''' <summary>
    ''' Script flag that handles if script is a networkdevice script
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsNetworkDeviceScript As Boolean
        Get
            Return If(_scriptFlags And PackedScript.ScriptFlags.NetworkDeviceScript, True, False)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.NetworkDeviceScript
            Else
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.NetworkDeviceScript
            End If
        End Set
    End Property

    ''' <summary>
    ''' Script flag that handles if script is a contact based script
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsContactBasedScript As Boolean
        Get
            Return If(_scriptFlags And PackedScript.ScriptFlags.ContactBasedScript, True, False)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.ContactBasedScript
            Else
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.ContactBasedScript
            End If
        End Set
    End Property


    Public Property IsLocationScript As Boolean
        Get
            Return _isLocationScript
        End Get
        Set(ByVal value As Boolean)
            _isLocationScript = value
        End Set
    End Property

    Public Property IsMainteanceScript As Boolean
        Get
            Return _isMainteanceScript
        End Get
        Set(ByVal value As Boolean)
            _isMainteanceScript = value
        End Set
    End Property

    Public Property IsFunctionScript As Boolean
        Get
            Return _isFunctionScript
        End Get
        Set(ByVal value As Boolean)
            _isFunctionScript = value
        End Set
    End Property

    Public Property ScriptVersion As Integer
        Get
            Return _scriptVersion
        End Get
        Set(ByVal value As Integer)
            _scriptVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Header GUID; LoadFromDataRow requires it to equal both LicenseScriptGuid and
    ''' InternalScriptGuid, and ModifyScriptGuid sets all three together.
    ''' </summary>
    Public Property ScriptGuid() As String
        Get
            Return _scriptGuid
        End Get
        Set(ByVal value As String)
            _scriptGuid = value
        End Set
    End Property

    Public Property LicenseType() As Integer
        Get
            Return _licenseType
        End Get
        Set(ByVal value As Integer)
            _licenseType = value
        End Set
    End Property

    ''' <summary>
    ''' Declared as Int64, but ReadLicenseNodes reads it back with CInt, so only values within
    ''' Integer range survive a save-and-load cycle without an OverflowException.
    ''' </summary>
    Public Property LicenseRunCounter() As Int64
        Get
            Return _licenseRunCounter
        End Get
        Set(ByVal value As Int64)
            _licenseRunCounter = value
        End Set
    End Property

    Public Property LicenseExpirationDate() As Date
        Get
            Return _licenseExpirationDate
        End Get
        Set(ByVal value As Date)
            _licenseExpirationDate = value
        End Set
    End Property
    Public Property LicenseScriptVersion() As Int64
        Get
            Return _licenseScriptVersion
        End Get
        Set(ByVal value As Int64)
            _licenseScriptVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Copied into the license XML; a mismatch with ScriptGuid makes LoadFromDataRow return False.
    ''' </summary>
    Public Property LicenseScriptGuid() As String
        Get
            Return _licenseScriptGuid
        End Get
        Set(ByVal value As String)
            _licenseScriptGuid = value
        End Set
    End Property

    ''' <summary>
    ''' Guards every table-backed property: False before any dataset exists, or after loading XML
    ''' that has no Scripts rows.
    ''' </summary>
    Public ReadOnly Property IsScriptTableValid() As Boolean
        Get
            Return ((_scriptTable Is Nothing = False) AndAlso (_scriptTable.Rows.Count > 0))
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes row 0 of the Scripts table; with no valid table or no such column the
    ''' getter gives "" and the setter drops the value without any error, so it only sticks after
    ''' InitializeScriptDataSet or a load.
    ''' </summary>
    Public Property ExtraDataFields As String
        Get
            If Not IsScriptTableValid Then Return ""
            If _scriptTable.Columns.Contains(ScriptTableExtradDataFields) Then
                Return _scriptTable.Rows(0).Item(ScriptTableExtradDataFields).ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Not IsScriptTableValid Then Exit Property
            If _scriptTable.Columns.Contains(ScriptTableExtradDataFields) Then
                _scriptTable.Rows(0).Item(ScriptTableExtradDataFields) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lives in the dataset row but is also written as a separate Parameters column by the SQL
    ''' builders, GetXMLExport and StoreInXmlNode.
    ''' </summary>
    Public Property ScriptParamters As String
        Get
            If Not IsScriptTableValid Then Return ""
            If _scriptTable.Columns.Contains(ScriptTableParameters) Then
                Return _scriptTable.Rows(0).Item(ScriptTableParameters).ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Not IsScriptTableValid Then Exit Property
            If _scriptTable.Columns.Contains(ScriptTableParameters) Then
                _scriptTable.Rows(0).Item(ScriptTableParameters) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only inside the dataset row, so it travels inside the ScriptData column and not as a
    ''' separate column.
    ''' </summary>
    Public Property ScriptGlobals As String
        Get
            If Not IsScriptTableValid Then Return ""
            If _scriptTable.Columns.Contains(ScriptTableGlobals) Then
                Return _scriptTable.Rows(0).Item(ScriptTableGlobals).ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Not IsScriptTableValid Then Exit Property
            If _scriptTable.Columns.Contains(ScriptTableGlobals) Then
                _scriptTable.Rows(0).Item(ScriptTableGlobals) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The cell must be convertible by CInt; a DBNull cell, which EnsureDataSetsHaveCorrectColumns
    ''' leaves in a column added to an existing row, makes this getter throw InvalidCastException.
    ''' </summary>
    Public Property InternalScriptVersion As Integer
        Get
            If Not IsScriptTableValid Then Return 0
            If _scriptTable.Columns.Contains(ScriptTableScriptVersion) Then
                Return CInt(_scriptTable.Rows(0).Item(ScriptTableScriptVersion))
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If Not IsScriptTableValid Then Exit Property
            If _scriptTable.Columns.Contains(ScriptTableScriptVersion) Then
                _scriptTable.Rows(0).Item(ScriptTableScriptVersion) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' GUID stored inside the dataset row; LoadFromDataRow compares it with ScriptGuid to confirm
    ''' that the ScriptData column belongs to this header.
    ''' </summary>
    Public Property InternalScriptGuid As String
        Get
            If Not IsScriptTableValid Then Return ""
            If _scriptTable.Columns.Contains(ScriptTableScriptGuid) Then
                Return _scriptTable.Rows(0).Item(ScriptTableScriptGuid).ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Not IsScriptTableValid Then Exit Property
            If _scriptTable.Columns.Contains(ScriptTableScriptGuid) Then
                _scriptTable.Rows(0).Item(ScriptTableScriptGuid) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' RevertScriptEncodedColumn sets this while decoding a column; the setter lets callers
    ''' override the result.
    ''' </summary>
    Public Property IsEncrypted() As Boolean
        Get
            Return _isEncrypted
        End Get
        Set(ByVal value As Boolean)
            _isEncrypted = value
        End Set
    End Property

    ''' <summary>
    ''' Always the inverse of IsEncrypted, so a script whose data needed decrypting is not editable.
    ''' </summary>
    Public ReadOnly Property IsEditable() As Boolean
        Get
            Return Not _isEncrypted
        End Get
    End Property
    ''' <summary>
    ''' Script flag that handles if script is an offline script
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsOfflineScript As Boolean
        Get
            Return If(_scriptFlags And PackedScript.ScriptFlags.Offline, True, False)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.Offline
            Else
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.Offline
            End If
        End Set
    End Property

    ''' <summary>
    ''' Script flag that handles if script should be ignored for mobile devices
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsIgnoredForMobile As Boolean
        Get
            Return If(_scriptFlags And PackedScript.ScriptFlags.IgnoreForMobile, True, False)
        End Get
        Set(ByVal value As Boolean)
            If (value = True) Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.IgnoreForMobile
            Else
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.IgnoreForMobile
            End If
        End Set
    End Property

    ''' <summary>
    ''' Script flag that handles if script is publicly viewable/sharable
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsPublicScript As Boolean
        Get
            Return If(_scriptFlags And PackedScript.ScriptFlags.PublicShareable, True, False)
        End Get
        Set(ByVal value As Boolean)
            If (value = True) Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.PublicShareable
            Else
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.PublicShareable
            End If
        End Set
    End Property

    ''' <summary>
    ''' Script flag that denotes a script was built internally by EvvaLin.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsSystemScript As Boolean
        Get
            Return If(_scriptFlags And PackedScript.ScriptFlags.SystemScript, True, False)
        End Get
        Set(ByVal value As Boolean)
            If (value = True) Then
                _scriptFlags = _scriptFlags Or PackedScript.ScriptFlags.SystemScript
            Else
                _scriptFlags = _scriptFlags And Not PackedScript.ScriptFlags.SystemScript
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the cipher key by appending CdKey and a CRLF ten times: CdKey "ABCDE" gives a
    ''' 70-character key. A CdKey under 5 characters returns "", which every caller treats as "no
    ''' key" and answers by returning "".
    ''' </summary>
    Private ReadOnly Property EncryptKey As String
        Get
            Dim encKey As New System.Text.StringBuilder
            If _cdKey.Length < 5 Then Return ""
            For x As Integer = 1 To 10
                encKey.Append(_cdKey).Append(vbCrLf)
            Next
            Return encKey.ToString
        End Get
    End Property

    ''' <summary>
    ''' Builds a LicenseData root with Type, RunCounter, ExpireDate, ScriptVersion and ScriptGuid
    ''' children in that order, each set from the matching property. ReadLicenseNodes matches
    ''' children by name, so the order is not relied on when reading.
    ''' </summary>
    Public Function GetLicenseXmlString() As String
        Dim xd As New XmlDocument
        Dim rootNode As XmlElement = xd.CreateElement(LicenseRootNode)
        xd.AppendChild(rootNode)

        Dim typeNode As XmlElement = xd.CreateElement(LicenseNodeType)
        typeNode.InnerText = Me.LicenseType.ToString()
        rootNode.AppendChild(typeNode)

        Dim runCounterNode As XmlElement = xd.CreateElement(LicenseNodeRunCounter)
        runCounterNode.InnerText = Me.LicenseRunCounter.ToString()
        rootNode.AppendChild(runCounterNode)

        Dim xmlDateCulture As New System.Globalization.CultureInfo(1033)
        Dim expireDateNode As XmlElement = xd.CreateElement(LicenseNodeExpireDate)
        ' The expiry is converted to UTC and written with a fixed pattern in a fixed culture (LCID
        ' 1033), so the text does not depend on the current machine's culture; ReadLicenseNodes
        ' parses it back in the same culture first.
        expireDateNode.InnerText = Me.LicenseExpirationDate.ToUniversalTime.ToString("dddd, MMMM dd, yyyy h:mm:ss tt", xmlDateCulture)
        rootNode.AppendChild(expireDateNode)

        Dim versionNode As XmlElement = xd.CreateElement(LicenseNodeScriptVersion)
        versionNode.InnerText = Me.LicenseScriptVersion.ToString()
        rootNode.AppendChild(versionNode)

        Dim guidNode As XmlElement = xd.CreateElement(LicenseNodeScriptGuid)
        guidNode.InnerText = Me.LicenseScriptGuid
        rootNode.AppendChild(guidNode)

        ' OuterXml gives the element markup without an XML declaration; this string is what gets
        ' compressed into the LicenseData column.
        Return xd.OuterXml

    End Function
    ''' <summary>
    ''' Ensures the Script and Steps data tables have the latest columns needed for processing
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnsureDataSetsHaveCorrectColumns()
        ' script table columns
        If _scriptTable Is Nothing Then _scriptTable = _sciptDataSet.Tables.Add(ScriptTableName)
        ' A dataset read from XML that has no step rows has no ScriptSteps table, and Tables(name)
        ' then returns Nothing, so an empty table is added here before the column checks run.
        If _scriptStepsTable Is Nothing Then _scriptStepsTable = _sciptDataSet.Tables.Add(ScriptStepsTableName)
        If Not _scriptTable.Columns.Contains(ScriptTableExtradDataFields) Then
            ' Adds any column missing from data sets read from stored XML, so the property and
            ' step readers can rely on every column. Rows that already exist get DBNull in an
            ' added column.
            _scriptTable.Columns.Add(ScriptTableExtradDataFields, GetType(String))
        End If
        If Not _scriptTable.Columns.Contains(ScriptTableParameters) Then
            _scriptTable.Columns.Add(ScriptTableParameters, GetType(String))
        End If
        If Not _scriptTable.Columns.Contains(ScriptTableGlobals) Then
            _scriptTable.Columns.Add(ScriptTableGlobals, GetType(String))
        End If
        If Not _scriptTable.Columns.Contains(ScriptTableScriptVersion) Then
            _scriptTable.Columns.Add(ScriptTableScriptVersion, GetType(Integer))
        End If
        If Not _scriptTable.Columns.Contains(ScriptTableScriptGuid) Then
            _scriptTable.Columns.Add(ScriptTableScriptGuid, GetType(String))
        End If

        ' steps table columns
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableAction) Then
            ' A column that already exists keeps whatever type it was loaded with; only missing
            ' columns are created here with these types, and existing rows get DBNull in them.
            _scriptStepsTable.Columns.Add(ScriptStepsTableAction, GetType(Integer))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableFunctionId) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableFunctionId, GetType(Integer))
        End If

        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamOne) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamOne, GetType(String))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamTwo) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamTwo, GetType(String))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamThree) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamThree, GetType(String))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamFour) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamFour, GetType(String))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamFive) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamFive, GetType(String))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamSort) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamSort, GetType(Integer))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamContinue) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamContinue, GetType(Integer))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableParamOsLimit) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableParamOsLimit, GetType(Integer))
        End If
        If Not _scriptStepsTable.Columns.Contains(ScriptStepsTableIndentation) Then
            _scriptStepsTable.Columns.Add(ScriptStepsTableIndentation, GetType(Integer))
        End If
    End Sub

    ''' <summary>
    ''' Discards any earlier dataset and steps, builds both tables, and adds the single script row
    ''' with empty strings, version 1 and a new GUID. It resets the flags and sets the license to
    ''' Unlicensed, and it always returns True. Loaders call it first so the table-backed setters
    ''' have a row to write into.
    ''' </summary>
    Public Function InitializeScriptDataSet() As Boolean

        'Create a new dataset
        _sciptDataSet = New DataSet("ScriptData")

        'Add a Scripts table
        _scriptTable = _sciptDataSet.Tables.Add(PackedScript.ScriptTableName)

        'Add a script steps table
        _scriptStepsTable = New DataTable(PackedScript.ScriptStepsTableName)
        ' The steps table is built on its own and then added; the result is the same as adding it
        ' by name, and EnsureDataSetsHaveCorrectColumns finds it already present.
        _sciptDataSet.Tables.Add(_scriptStepsTable)

        ' add global/necessary columns to define
        EnsureDataSetsHaveCorrectColumns()

        'Create a row for the script
        Dim newRow As DataRow = _scriptTable.NewRow

        newRow.Item(ScriptTableExtradDataFields) = ""
        newRow.Item(ScriptTableParameters) = ""
        newRow.Item(ScriptTableGlobals) = ""
        newRow.Item(ScriptTableScriptVersion) = 1
        ' Only the internal GUID gets the new value; ScriptGuid and LicenseScriptGuid keep theirs,
        ' so the integrity checks in LoadFromDataRow would fail until ModifyScriptGuid or a loader
        ' sets all three to one value.
        newRow.Item(ScriptTableScriptGuid) = Guid.NewGuid.ToString()
        _scriptTable.Rows.Add(newRow)

        ' Clearing the flags also drops the UserResponse bit, which matches the empty steps table
        ' just created.
        _scriptFlags = 0
        _licenseType = LicenseTypes.Unlicensed

        Return True
    End Function

    ''' <summary>
    ''' Builds a script from a row in the older column layout (Name, Permission, Version, GUID) plus
    ''' a separate steps DataSet. InitializeScriptDataSet must run before ExtraDataFields,
    ''' ScriptParamters, ScriptGlobals and the internal version and GUID are set, or those setters
    ''' find no row and drop their values. It always returns True; a missing column or a DBNull in a
    ''' CInt or CBool conversion throws instead.
    ''' </summary>
    Public Function CreatePackedScriptFromOldData(ByVal argScriptDataRow As DataRow, ByVal argScriptSteps As DataSet, ByVal argNewId As Boolean) As Boolean
        'Set defaults
        Me.LicenseType = 1 'unlicensed

        InitializeScriptDataSet()
        ' With argNewId the id becomes -1, so a later insert statement lets the database assign a
        ' new ScriptId.
        If argNewId Then
            Me.ScriptId = -1
        Else
            Me.ScriptId = CInt(argScriptDataRow("ScriptId"))
        End If
        Me.FolderId = CInt(argScriptDataRow("FolderId"))
        Me.ScriptName = argScriptDataRow("Name").ToString
        Me.EditPermissions = argScriptDataRow("EditPermission").ToString
        Me.ViewPermissions = argScriptDataRow("Permission").ToString
        Me.ScriptNotes = argScriptDataRow("Notes").ToString
        Me.IsComputerScript = CBool(argScriptDataRow("ComputerScript"))
        Me.IsLocationScript = CBool(argScriptDataRow("LocationScript"))
        Me.IsMainteanceScript = CBool(argScriptDataRow("MaintenanceScript"))
        Me.IsFunctionScript = CBool(argScriptDataRow("FunctionScript"))
        Me.IsSystemScript = CBool(argScriptDataRow("SystemScript"))
        ' The old row must already carry ExtraDataFields, Parameters and Globals columns under the
        ' same names the Scripts table uses.
        Me.ExtraDataFields = argScriptDataRow(Me.ScriptTableExtradDataFields).ToString
        Me.ScriptParamters = argScriptDataRow(Me.ScriptTableParameters).ToString
        Me.ScriptGlobals = argScriptDataRow(Me.ScriptTableGlobals).ToString
        Me.ScriptVersion = CInt(argScriptDataRow("Version"))
        Me.ScriptGuid = argScriptDataRow("GUID").ToString()
        ' Copies the header version and GUID into the dataset row and the GUID into the license,
        ' so all three GUIDs agree and a later LoadFromDataRow of the saved script passes its
        ' integrity checks.
        Me.InternalScriptVersion = ScriptVersion
        Me.InternalScriptGuid = ScriptGuid
        Me.LicenseScriptGuid = ScriptGuid
        ' Only the first table of argScriptSteps is read; a Nothing dataset, no tables or no rows
        ' simply give a script without steps.
        If (argScriptSteps Is Nothing = False) Then
            If (argScriptSteps.Tables.Count > 0) Then
                If (argScriptSteps.Tables(0).Rows.Count > 0) Then
                    For Each row As DataRow In argScriptSteps.Tables(0).Rows
                        ' Each step is appended in the source row order with the default
                        ' indentation 0, since the old layout has no Indentation column; Sort,
                        ' Continue and OSLimit must be non-DBNull for CInt.
                        Me.AddScriptStep(CInt(row.Item(Me.ScriptStepsTableAction)), CInt(row.Item(Me.ScriptStepsTableFunctionId)),
                                                    row.Item(Me.ScriptStepsTableParamOne).ToString, _
                                                    row.Item(Me.ScriptStepsTableParamTwo).ToString, _
                                                    row.Item(Me.ScriptStepsTableParamThree).ToString, _
                                                    row.Item(Me.ScriptStepsTableParamFour).ToString, _
                                                    row.Item(Me.ScriptStepsTableParamFive).ToString, _
                                                    CInt(row.Item(Me.ScriptStepsTableParamSort)), _
                                                    CInt(row.Item(Me.ScriptStepsTableParamContinue)), _
                                                    CInt(row.Item("OSLimit")))
                    Next
                End If
            End If
        End If
        ' A trailing asterisk marks an offline script: "Cleanup**" sets IsOfflineScript and
        ' becomes "Cleanup", because TrimEnd removes every trailing asterisk.
        If Me.ScriptName.EndsWith("*") Then
            Me.IsOfflineScript = True
            Me.ScriptName = Me.ScriptName.TrimEnd("*"c)
        End If

        Me.IsPublicScript = CBool(argScriptDataRow("Public"))

        Return True
    End Function

    ''' <summary>
    ''' Appends one row with no sorting and no duplicate check, so step order comes only from
    ''' argSort. Adding an InitialUserResponse step sets the UserResponse flag; removing such a row
    ''' through the live table later does not clear it, and only ClearScriptSteps or a reload does.
    ''' </summary>
    Public Sub AddScriptStep(ByVal argAction As Integer, ByVal argFunction As Integer, ByVal argParamOne As String, ByVal argParamTwo As String, ByVal argParamThree As String, ByVal argParamFour As String, _
                                ByVal argParamFive As String, ByVal argSort As Integer, ByVal argContinue As Integer, ByVal argOsLimit As Integer, Optional ByVal argIndentation As Integer = 0)
        Dim newStep As DataRow = _scriptStepsTable.NewRow()
        newStep.Item(ScriptStepsTableAction) = argAction
        newStep.Item(ScriptStepsTableFunctionId) = argFunction
        newStep.Item(ScriptStepsTableParamOne) = argParamOne
        newStep.Item(ScriptStepsTableParamTwo) = argParamTwo
        newStep.Item(ScriptStepsTableParamThree) = argParamThree
        newStep.Item(ScriptStepsTableParamFour) = argParamFour
        newStep.Item(ScriptStepsTableParamFive) = argParamFive
        newStep.Item(ScriptStepsTableParamSort) = argSort
        newStep.Item(ScriptStepsTableParamContinue) = argContinue
        newStep.Item(ScriptStepsTableParamOsLimit) = argOsLimit
        newStep.Item(ScriptStepsTableIndentation) = argIndentation
        _scriptStepsTable.Rows.Add(newStep)
        Select Case argFunction
            Case FunctionIdentifiers.InitialUserResponse
                Me._scriptFlags = Me._scriptFlags Or ScriptFlags.UserResponse
        End Select
    End Sub

    ''' <summary>
    ''' Empties the steps table and clears the UserResponse bit together, keeping that flag
    ''' consistent with the steps that remain.
    ''' </summary>
    Public Sub ClearScriptSteps()
        _scriptStepsTable.Rows.Clear()
        _scriptFlags = _scriptFlags And Not ScriptFlags.UserResponse
    End Sub

    ''' <summary>
    ''' Encodes the license XML and the dataset XML, and for any non-Unlicensed type encrypts both
    ''' with EncryptKey. When no key can be built it returns "" instead of SQL, so callers must
    ''' treat an empty result as a failure. Text fields go through
    ''' StringUtilities.EscapeStringForSql; the two encoded columns are placed into the statement as
    ''' produced.
    ''' </summary>
    Public Function BuildLtScriptsInsertStatement() As String
        Dim licenseColumn As String = ""
        Dim scriptColumn As String = ""

        licenseColumn = StringUtilities.GzipString(Me.GetLicenseXmlString)
        scriptColumn = StringUtilities.GzipString(Me._sciptDataSet.GetXml)
        If (Me.LicenseType <> LicenseTypes.Unlicensed) Then
            Dim encKey As String = Me.EncryptKey
            If (encKey = "") Then Return encKey
            ' The same fixed literal is passed to EvvaLinHash.Decrypt in
            ' RevertScriptEncodedColumn; both places must use the same value, or data saved by one
            ' cannot be read by the other.
            licenseColumn = EvvaLinHash.Encrypt(licenseColumn, "", encKey, "Thank you for using EvvaLin.")
            scriptColumn = EvvaLinHash.Encrypt(scriptColumn, "", encKey, "Thank you for using EvvaLin.")
        End If

        ' A stored id such as 42 gives an INSERT that names ScriptId explicitly; -1 or 0 gives the
        ' second form without that column.
        If Me.ScriptId > 0 Then
            Return String.Format("INSERT INTO LT_Scripts(ScriptId,FolderId,ScriptName,ScriptNotes,Permission,EditPermission,ComputerScript,LocationScript,MaintenanceScript,FunctionScript,LicenseData,ScriptData,ScriptVersion,ScriptGuid,ScriptFlags,Parameters) " &
                                     " Values({0},{1},'{2}','{3}','{4}','{5}',{6},{7},{8},{9},'{10}','{11}','{12}','{13}','{14}','{15}')",
                                     Me.ScriptId, _
                                     Me.FolderId, _
                                     StringUtilities.EscapeStringForSql(Me.ScriptName), _
                                     StringUtilities.EscapeStringForSql(Me.ScriptNotes), _
                                     StringUtilities.EscapeStringForSql(Me.ViewPermissions), _
                                     StringUtilities.EscapeStringForSql(Me.EditPermissions), _
                                     If(Me.IsComputerScript, 1, 0), _
                                     If(Me.IsLocationScript, 1, 0), _
                                     If(Me.IsMainteanceScript, 1, 0), _
                                     If(Me.IsFunctionScript, 1, 0), _
                                     licenseColumn, _
                                     scriptColumn, _
                                     Me.ScriptVersion, _
                                     StringUtilities.EscapeStringForSql(Me.ScriptGuid), _
                                     Me._scriptFlags, _
                                     StringUtilities.EscapeStringForSql(Me.ScriptParamters))
        Else
            Return String.Format("INSERT INTO LT_Scripts(FolderId,ScriptName,ScriptNotes,Permission,EditPermission,ComputerScript,LocationScript,MaintenanceScript,FunctionScript,LicenseData,ScriptData,ScriptVersion,ScriptGuid,ScriptFlags,Parameters) " &
                        "Values('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}','{10}','{11}','{12}',{13},'{14}')",
                        Me.FolderId, _
                        StringUtilities.EscapeStringForSql(Me.ScriptName), _
                        StringUtilities.EscapeStringForSql(Me.ScriptNotes), _
                        StringUtilities.EscapeStringForSql(Me.ViewPermissions), _
                        StringUtilities.EscapeStringForSql(Me.EditPermissions), _
                        If(Me.IsComputerScript, 1, 0), _
                           If(Me.IsLocationScript, 1, 0), _
                           If(Me.IsMainteanceScript, 1, 0), _
                           If(Me.IsFunctionScript, 1, 0), _
                           licenseColumn, _
                           scriptColumn, _
                           Me.ScriptVersion, _
                           StringUtilities.EscapeStringForSql(Me.ScriptGuid), _
                           Me._scriptFlags, _
                           StringUtilities.EscapeStringForSql(Me.ScriptParamters))
        End If
    End Function

    ''' <summary>
    ''' Returns only the encoded ScriptData value, using the same compression and encryption rules
    ''' as the insert and update builders, and "" for a licensed script with no usable key.
    ''' </summary>
    Public Function BuildLtScriptsStepsColumn() As String
        Dim scriptColumn As String = ""

        scriptColumn = StringUtilities.GzipString(Me._sciptDataSet.GetXml)
        If (Me.LicenseType <> LicenseTypes.Unlicensed) Then
            Dim encKey As String = Me.EncryptKey
            If (encKey = "") Then Return encKey
            scriptColumn = EvvaLinHash.Encrypt(scriptColumn, "", encKey, "Thank you for using EvvaLin.")
        End If

        Return scriptColumn
    End Function


    ''' <summary>
    ''' With useGuidAsUpdateKey the row is found by ScriptGuid and the GUID is not rewritten, so the
    ''' placeholders shift ({0} is the GUID, {13} the flags); otherwise the row is found by ScriptId
    ''' and ScriptGuid is overwritten. Like the insert builder, it returns "" when a licensed script
    ''' has no key.
    ''' </summary>
    Public Function BuildLtScriptsUpdateStatement(Optional useGuidAsUpdateKey As Boolean = False) As String
        Dim licenseColumn As String = ""
        Dim scriptColumn As String = ""

        licenseColumn = StringUtilities.GzipString(Me.GetLicenseXmlString)
        scriptColumn = StringUtilities.GzipString(Me._sciptDataSet.GetXml)
        If (Me.LicenseType <> LicenseTypes.Unlicensed) Then
            Dim encKey As String = Me.EncryptKey
            If (encKey = "") Then Return encKey
            licenseColumn = EvvaLinHash.Encrypt(licenseColumn, "", encKey, "Thank you for using EvvaLin.")
            scriptColumn = EvvaLinHash.Encrypt(scriptColumn, "", encKey, "Thank you for using EvvaLin.")
        End If

        If useGuidAsUpdateKey Then
            Return String.Format("UPDATE LT_Scripts Set FolderId={1},ScriptName='{2}',ScriptNotes='{3}',Permission='{4}',EditPermission='{5}',ComputerScript={6},LocationScript={7},MaintenanceScript={8},FunctionScript={9},LicenseData='{10}',ScriptData='{11}',ScriptVersion={12}, ScriptFlags={13},Parameters='{14}' " &
                                 "WHERE ScriptGuid='{0}' ",
                                 StringUtilities.EscapeStringForSql(Me.ScriptGuid),
                                 Me.FolderId,
                                 StringUtilities.EscapeStringForSql(Me.ScriptName),
                                 StringUtilities.EscapeStringForSql(Me.ScriptNotes),
                                 StringUtilities.EscapeStringForSql(Me.ViewPermissions),
                                 StringUtilities.EscapeStringForSql(Me.EditPermissions),
                                 If(Me.IsComputerScript, 1, 0),
                                 If(Me.IsLocationScript, 1, 0),
                                 If(Me.IsMainteanceScript, 1, 0),
                                 If(Me.IsFunctionScript, 1, 0),
                                 licenseColumn,
                                 scriptColumn,
                                 Me.ScriptVersion,
                                 Me._scriptFlags,
                                 StringUtilities.EscapeStringForSql(Me.ScriptParamters))
        Else
            Return String.Format("UPDATE LT_Scripts Set FolderId={1},ScriptName='{2}',ScriptNotes='{3}',Permission='{4}',EditPermission='{5}',ComputerScript={6},LocationScript={7},MaintenanceScript={8},FunctionScript={9},LicenseData='{10}',ScriptData='{11}',ScriptVersion={12}, ScriptGuid='{13}',ScriptFlags={14},Parameters='{15}' " &
                                 "WHERE ScriptId={0} ",
                                 Me.ScriptId,
                                 Me.FolderId,
                                 StringUtilities.EscapeStringForSql(Me.ScriptName),
                                 StringUtilities.EscapeStringForSql(Me.ScriptNotes),
                                 StringUtilities.EscapeStringForSql(Me.ViewPermissions),
                                 StringUtilities.EscapeStringForSql(Me.EditPermissions),
                                 If(Me.IsComputerScript, 1, 0),
                                 If(Me.IsLocationScript, 1, 0),
                                 If(Me.IsMainteanceScript, 1, 0),
                                 If(Me.IsFunctionScript, 1, 0),
                                 licenseColumn,
                                 scriptColumn,
                                 Me.ScriptVersion,
                                 StringUtilities.EscapeStringForSql(Me.ScriptGuid),
                                 Me._scriptFlags,
                                 StringUtilities.EscapeStringForSql(Me.ScriptParamters))
        End If
    End Function

    ''' <summary>
    ''' Rewrites only LicenseData for the row with this ScriptId, encoding it the same way as the
    ''' full statements and returning "" when a licensed script has no key.
    ''' </summary>
    Public Function BuildLtScriptsUpdateLicenseColumnStatement() As String
        Dim licenseColumn As String = StringUtilities.GzipString(Me.GetLicenseXmlString)
        If Not (Me.LicenseType = LicenseTypes.Unlicensed) Then
            Dim encKey As String = Me.EncryptKey
            If (encKey = "") Then Return encKey
            licenseColumn = EvvaLinHash.Encrypt(licenseColumn, "", encKey, "Thank you for using EvvaLin.")
        End If
        Return String.Format("UPDATE LT_Scripts Set LicenseData='{1}' where ScriptId={0}", Me.ScriptId, licenseColumn)
    End Function

    ''' <summary>
    ''' Writes only the header columns and leaves LicenseData and ScriptData untouched, so it needs
    ''' no EncryptKey; the flags and type values are placed inside quotes here.
    ''' </summary>
    Public Function BuildEncryptedUpdateSql() As String
        Return String.Format("UPDATE LT_Scripts set FolderId={0},ScriptName='{1}',ScriptNotes='{2}',Permission='{3}',EditPermission='{4}', ComputerScript='{5}',LocationScript='{6}',MaintenanceScript='{7}',FunctionScript='{8}',ScriptFlags = '{9}' where ScriptId={10}", _
                             Me.FolderId, _
                             StringUtilities.EscapeStringForSql(Me.ScriptName), _
                             StringUtilities.EscapeStringForSql(Me.ScriptNotes), _
                             StringUtilities.EscapeStringForSql(Me.ViewPermissions), _
                             StringUtilities.EscapeStringForSql(Me.EditPermissions), _
                             If(Me.IsComputerScript, 1, 0), _
                             If(Me.IsLocationScript, 1, 0), _
                             If(Me.IsMainteanceScript, 1, 0), _
                             If(Me.IsFunctionScript, 1, 0), _
                             Me._scriptFlags, _
                             Me.ScriptId)
    End Function

    ''' <summary>
    ''' Decodes a stored column in three stages: text already starting with "&lt;" is plain XML;
    ''' otherwise a gunzip result starting with "&lt;" counts as unencrypted; otherwise the text is
    ''' decrypted with EncryptKey and then gunzipped. As a side effect it sets _isEncrypted, which
    ''' LoadFromDataRow compares between the two columns. Any failure returns "".
    ''' </summary>
    Public Function RevertScriptEncodedColumn(ByVal argColumnData As String) As String
        Dim retrievedData As String
        Dim decKey As String = ""

        ' Position 0 is required, so data with leading whitespace before "<" goes on to the gunzip
        ' attempt.
        If (argColumnData.IndexOf("<") = 0) Then
            _isEncrypted = False
            Return argColumnData
        Else
            Try
                'Try unencrypted first
                retrievedData = StringUtilities.GunzipString(argColumnData)
                If (retrievedData.IndexOf("<") = 0) Then
                    _isEncrypted = False
                    Return retrievedData
                End If
            Catch xc As Exception
            End Try
        End If
        ' The flag is set before the key check, so a licensed script read without a CdKey still
        ' reports itself as encrypted and not editable.
        _isEncrypted = True
        decKey = Me.EncryptKey
        ' Without a key nothing can be decrypted; the empty string lets callers see the failure
        ' through their "<" checks.
        If (decKey = "") Then
            Return decKey
        End If
        Try
            'Now try encrypted
            retrievedData = StringUtilities.GunzipString(EvvaLinHash.Decrypt(argColumnData, decKey, "Thank you for using EvvaLin."))
            If (retrievedData.IndexOf("<") = 0) Then
                Return retrievedData
            End If
        Catch xc As Exception
        End Try
        ' Reached when decryption or gunzip throws, or when the result does not start with "<";
        ' callers get "" either way.
        Return ""
    End Function

    ''' <summary>
    ''' Writes a NewDataSet and Table element pair holding the header fields and both encoded
    ''' columns, and closes both elements itself, so the writer ends at the same depth it started. A
    ''' licensed script has both data columns encrypted with EncryptKey, as in the SQL builders.
    ''' </summary>
    Public Function GetXMLExport(ByVal xw As Xml.XmlWriter) As String
        xw.WriteStartElement("NewDataSet")
        xw.WriteStartElement("Table")
        xw.WriteStartElement("ScriptId")
        xw.WriteValue(Me.ScriptId)
        xw.WriteEndElement()
        xw.WriteStartElement("FolderId")
        xw.WriteValue(Me.FolderId)
        xw.WriteEndElement()
        xw.WriteStartElement("ScriptName")
        xw.WriteValue(Me.ScriptName)
        xw.WriteEndElement()
        xw.WriteStartElement("ScriptNotes")
        xw.WriteValue(Me.ScriptNotes)
        xw.WriteEndElement()
        xw.WriteStartElement("Permission")
        xw.WriteValue(Me.ViewPermissions)
        xw.WriteEndElement()
        xw.WriteStartElement("EditPermission")
        xw.WriteValue(Me.EditPermissions)
        xw.WriteEndElement()
        xw.WriteStartElement("ComputerScript")
        ' The type flags are written as the text "1" or "0", matching the integer columns in the
        ' SQL statements.
        xw.WriteValue(If(Me._isComputerScript, 1, 0).ToString)
        xw.WriteEndElement()
        xw.WriteStartElement("LocationScript")
        xw.WriteValue(If(Me._isLocationScript, 1, 0).ToString)
        xw.WriteEndElement()
        xw.WriteStartElement("MaintenanceScript")
        xw.WriteValue(If(Me._isMainteanceScript, 1, 0).ToString)
        xw.WriteEndElement()
        xw.WriteStartElement("FunctionScript")
        xw.WriteValue(If(Me._isFunctionScript, 1, 0).ToString)
        xw.WriteEndElement()
        If (Not Me._licenseType = LicenseTypes.Unlicensed) Then
            Dim encKey As String = Me.EncryptKey
            xw.WriteStartElement("LicenseData")
            xw.WriteValue(EvvaLinHash.Encrypt(StringUtilities.GzipString(Me.GetLicenseXmlString), "", encKey, "Thank you for using EvvaLin."))
            xw.WriteEndElement()
            xw.WriteStartElement("ScriptData")
            xw.WriteValue(EvvaLinHash.Encrypt(StringUtilities.GzipString(Me._sciptDataSet.GetXml), "", encKey, "Thank you for using EvvaLin."))
            xw.WriteEndElement()
        Else
            xw.WriteStartElement("LicenseData")
            xw.WriteValue(StringUtilities.GzipString(Me.GetLicenseXmlString))
            xw.WriteEndElement()
            xw.WriteStartElement("ScriptData")
            xw.WriteValue(StringUtilities.GzipString(Me._sciptDataSet.GetXml))
            xw.WriteEndElement()
        End If
        xw.WriteStartElement("ScriptVersion")
        xw.WriteValue(Me.ScriptVersion)
        xw.WriteEndElement()
        xw.WriteStartElement("ScriptGuid")
        xw.WriteValue(Me.ScriptGuid)
        xw.WriteEndElement()
        xw.WriteStartElement("ScriptFlags")
        ' The raw flag integer is written, including the UserResponse bit set by AddScriptStep.
        xw.WriteValue(Me._scriptFlags)
        xw.WriteEndElement()
        xw.WriteStartElement(PackedScript.ScriptTableParameters)
        xw.WriteValue(Me.ScriptParamters)
        xw.WriteEndElement()
        xw.WriteEndElement()
        xw.WriteEndElement()
    End Function

    ''' <summary>
    ''' Loads header fields, then decodes the license column and the ScriptData column, rebuilds the
    ''' dataset and ensures its columns. It returns True only when both columns had the same
    ''' encryption state and the license, header and internal GUIDs all match. A False result can
    ''' come after the object is partly or fully loaded, so callers must check it before trusting
    ''' the data.
    ''' </summary>
    Public Function LoadFromDataRow(ByVal argRow As DataRow) As Boolean
        Dim integrityGood As Boolean
        Dim licenseDoc As XmlDocument
        Dim columnBytes As Byte()
        Dim columnXml As String
        Dim licenseNode As XmlNode
        Dim prevEncrypt As Boolean

        _isEncrypted = True

        Me.ScriptId = CInt(argRow.Item("ScriptId"))
        Me.FolderId = CInt(argRow.Item("FolderId"))
        Me.ScriptName = argRow.Item("ScriptName").ToString
        Me.ScriptNotes = argRow.Item("ScriptNotes").ToString
        Me.ViewPermissions = argRow.Item("Permission").ToString
        Me.EditPermissions = argRow.Item("EditPermission").ToString
        Me.IsComputerScript = CBool(argRow.Item("ComputerScript"))
        Me.IsLocationScript = CBool(argRow.Item("LocationScript"))
        Me.IsMainteanceScript = CBool(argRow.Item("MaintenanceScript"))
        Me.IsFunctionScript = CBool(argRow.Item("FunctionScript"))
        Me.ScriptVersion = CInt(argRow.Item("ScriptVersion"))
        Me.ScriptGuid = argRow.Item("ScriptGuid").ToString
        Me._scriptFlags = CInt(argRow.Item("ScriptFlags"))

        ' The license column must hold a Byte array; its bytes are read as ASCII text before
        ' decoding.
        columnBytes = CType(argRow.Item(PackedScript.LicenseRootNode), Byte())
        columnXml = RevertScriptEncodedColumn(System.Text.Encoding.ASCII.GetString(columnBytes))
        ' An undecodable license stops the load here: header fields are already overwritten, but
        ' the dataset and license values still hold their earlier contents.
        If (columnXml.IndexOf("<") <> 0) Then Return False
        licenseDoc = New XmlDocument()
        licenseDoc.LoadXml(columnXml)
        ' Captures the encryption state of the license column before decoding ScriptData
        ' overwrites _isEncrypted, so the two states can be compared below.
        prevEncrypt = Me._isEncrypted
        ' Starts from the first child of the license root; ReadLicenseNodes then walks through the
        ' sibling elements.
        licenseNode = licenseDoc.DocumentElement.FirstChild
        ReadLicenseNodes(licenseNode)

        columnBytes = CType(argRow.Item("ScriptData"), Byte())
        columnXml = RevertScriptEncodedColumn(System.Text.Encoding.ASCII.GetString(columnBytes))
        Me._sciptDataSet = New DataSet
        Using xmlStream As New StringReader(columnXml)
            Me._sciptDataSet.ReadXml(xmlStream)
        End Using
        ' A table missing from the XML comes back as Nothing here;
        ' EnsureDataSetsHaveCorrectColumns adds any missing table and column.
        Me._scriptTable = _sciptDataSet.Tables(PackedScript.ScriptTableName)
        Me._scriptStepsTable = _sciptDataSet.Tables(PackedScript.ScriptStepsTableName)
        ' add global/necessary columns to define
        EnsureDataSetsHaveCorrectColumns()

        ' The checks run in order and the first mismatch decides: an encryption-state difference
        ' fails first, then a license GUID differing from the header GUID, then a header GUID
        ' differing from the internal one.
        If Not prevEncrypt = _isEncrypted Then
            integrityGood = False
        ElseIf Not LicenseScriptGuid = ScriptGuid Then
            integrityGood = False
        ElseIf Not ScriptGuid = InternalScriptGuid Then
            integrityGood = False
        Else
            integrityGood = True
        End If
        Return integrityGood
    End Function

    ''' <summary>
    ''' Walks the node and its following siblings, setting a property for each known element name
    ''' and ignoring unknown names, so element order does not matter. A non-numeric type, counter or
    ''' version text makes CInt throw, and nothing here catches it.
    ''' </summary>
    Private Sub ReadLicenseNodes(ByVal licenseNode As XmlNode)
        While (Not licenseNode Is Nothing)
            Select Case licenseNode.Name
                Case PackedScript.LicenseNodeType
                    Me.LicenseType = CInt(licenseNode.InnerText)
                Case PackedScript.LicenseNodeRunCounter
                    Me.LicenseRunCounter = CInt(licenseNode.InnerText)
                Case PackedScript.LicenseNodeExpireDate
                    Dim xmlDateCulture As New System.Globalization.CultureInfo(1033)
                    ' The expiry text is tried first with the "U" pattern in the same fixed
                    ' culture the writer uses, then with Date.Parse in the current culture, then
                    ' with Date.Parse in the "en" culture.
                    If Date.TryParseExact(licenseNode.InnerText, "U", xmlDateCulture, Globalization.DateTimeStyles.None, Me.LicenseExpirationDate) = False Then
                        Try
                            Me.LicenseExpirationDate = Date.Parse(licenseNode.InnerText)
                        Catch ex As Exception
                            Try
                                Me.LicenseExpirationDate = Date.Parse(licenseNode.InnerText, New System.Globalization.CultureInfo("en"))
                            Catch exin As Exception
                                ' When every parse fails, the expiry becomes New Date(0), midnight
                                ' of 1 January of year 1, so a bad date never throws.
                                Me.LicenseExpirationDate = New Date(0)
                            End Try
                        End Try
                    End If
                Case PackedScript.LicenseNodeScriptVersion
                    Me.LicenseScriptVersion = CInt(licenseNode.InnerText)
                Case PackedScript.LicenseNodeScriptGuid
                    Me.LicenseScriptGuid = licenseNode.InnerText
            End Select
            licenseNode = licenseNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Returns the live table, not a copy; rows changed through it are what the SQL and XML
    ''' builders save next.
    ''' </summary>
    Public Function GetScriptStepTable() As DataTable
        Return _scriptStepsTable
    End Function

    ''' <summary>
    ''' Passes argSearch as a DataTable.Select filter expression, such as "Action=2"; a malformed
    ''' expression throws, and the returned rows are the live ones.
    ''' </summary>
    Public Function DoFunctionSearch(ByVal argSearch As String) As DataRow()
        Return _scriptStepsTable.Select(argSearch)
    End Function

    ''' <summary>
    ''' Sets the header, internal and license GUIDs together so LoadFromDataRow's GUID checks keep
    ''' passing after a save; the internal one is dropped when no Scripts row exists.
    ''' </summary>
    Public Sub ModifyScriptGuid(ByVal argGuid As String)
        Me.ScriptGuid = argGuid
        Me.InternalScriptGuid = argGuid
        Me.LicenseScriptGuid = argGuid
    End Sub

    ''' <summary>
    ''' Adds one child element carrying the given text; InnerText escapes markup characters, so any
    ''' string value is safe to store.
    ''' </summary>
    Private Sub QuickAddNodeAndData(ByVal nodeName As String, ByVal nodeValue As String, ByVal parentNode As XmlElement, ByVal doc As XmlDocument)
        Dim newNode As XmlElement
        newNode = doc.CreateElement(nodeName)
        newNode.InnerText = nodeValue
        parentNode.AppendChild(newNode)
    End Sub

    ''' <summary>
    ''' Writes the compact form that RetrieveFromXmlNode reads back, using short element names.
    ''' Unlike the SQL builders it never encrypts, even for a licensed script; only compression is
    ''' applied to the license and dataset XML.
    ''' </summary>
    Public Sub StoreInXmlNode(ByVal rootNode As XmlElement, ByVal doc As XmlDocument)
        Dim licenseXml As String = StringUtilities.GzipString(GetLicenseXmlString())
        QuickAddNodeAndData("ld", licenseXml, rootNode, doc)
        ' store compressed version
        QuickAddNodeAndData("sd", StringUtilities.GzipString(Me._sciptDataSet.GetXml), rootNode, doc)
        ' store script id and fold id
        QuickAddNodeAndData("si", Me.ScriptId.ToString, rootNode, doc)
        QuickAddNodeAndData("fi", Me.FolderId.ToString, rootNode, doc)
        ' store script name, notes, permissions and type
        QuickAddNodeAndData("sname", Me.ScriptName, rootNode, doc)
        QuickAddNodeAndData("snote", Me.ScriptNotes, rootNode, doc)
        QuickAddNodeAndData("vp", Me.ViewPermissions, rootNode, doc)
        QuickAddNodeAndData("ep", Me.EditPermissions, rootNode, doc)
        ' Boolean.ToString gives "True" or "False", which CBool in RetrieveFromXmlNode turns back
        ' into the same value.
        QuickAddNodeAndData("ics", Me.IsComputerScript.ToString, rootNode, doc)
        QuickAddNodeAndData("ils", Me.IsLocationScript.ToString, rootNode, doc)
        QuickAddNodeAndData("ims", Me.IsMainteanceScript.ToString, rootNode, doc)
        QuickAddNodeAndData("ifs", Me.IsFunctionScript.ToString, rootNode, doc)
        ' store script version and guid
        QuickAddNodeAndData("sv", Me.ScriptVersion.ToString, rootNode, doc)
        QuickAddNodeAndData("sg", Me.ScriptGuid, rootNode, doc)
        ' script flags
        QuickAddNodeAndData("sf", Me._scriptFlags.ToString, rootNode, doc)
        ' store parameters
        QuickAddNodeAndData("sp", Me.ScriptParamters.ToString, rootNode, doc)
    End Sub

    ''' <summary>
    ''' Starts from InitializeScriptDataSet, so an element missing from the node keeps its fresh
    ''' default, and a node without "sd" leaves an empty script with a new internal GUID. "sp"
    ''' writes into whatever dataset is current when it is met; StoreInXmlNode writes "sd" before
    ''' "sp", so the parameters land in the restored dataset rather than being replaced by it.
    ''' </summary>
    Public Sub RetrieveFromXmlNode(ByVal scriptNode As XmlNode)
        Dim parsedData As String
        Dim dataNode As XmlNode

        InitializeScriptDataSet()
        'Need to iterate through all the nodes and record the values.
        dataNode = scriptNode.FirstChild
        While (Not dataNode Is Nothing)

            Select Case dataNode.Name
                ' The license text is only gunzipped here; no decryption step exists on this path,
                ' which matches StoreInXmlNode never encrypting.
                Case "ld"
                    parsedData = StringUtilities.GunzipString(dataNode.InnerText)
                    Dim licenseDoc As New XmlDocument()
                    licenseDoc.LoadXml(parsedData)
                    ReadLicenseNodes(licenseDoc.DocumentElement.FirstChild)
                ' Replaces the dataset built by InitializeScriptDataSet, then fetches both tables
                ' again and ensures their columns, as LoadFromDataRow does.
                Case "sd"
                    parsedData = StringUtilities.GunzipString(dataNode.InnerText)
                    Me._sciptDataSet = New DataSet
                    Using xmlStream As New StringReader(parsedData)
                        Me._sciptDataSet.ReadXml(xmlStream)
                    End Using
                    Me._scriptTable = _sciptDataSet.Tables(PackedScript.ScriptTableName)
                    Me._scriptStepsTable = _sciptDataSet.Tables(PackedScript.ScriptStepsTableName)
                    EnsureDataSetsHaveCorrectColumns()
                ' Numeric elements go through CInt and boolean ones through CBool, so malformed
                ' text throws out of the loop and leaves the earlier fields already set.
                Case "si"
                    Me.ScriptId = CInt(dataNode.InnerText)
                Case "fi"
                    Me.FolderId = CInt(dataNode.InnerText)
                Case "sname"
                    Me.ScriptName = dataNode.InnerText
                Case "snote"
                    Me.ScriptNotes = dataNode.InnerText
                Case "vp"
                    Me.ViewPermissions = dataNode.InnerText
                Case "ep"
                    Me.EditPermissions = dataNode.InnerText
                Case "ics"
                    Me.IsComputerScript = CBool(dataNode.InnerText)
                Case "ils"
                    Me.IsLocationScript = CBool(dataNode.InnerText)
                Case "ims"
                    Me.IsMainteanceScript = CBool(dataNode.InnerText)
                Case "ifs"
                    Me.IsFunctionScript = CBool(dataNode.InnerText)
                Case "sv"
                    Me.ScriptVersion = CInt(dataNode.InnerText)
                Case "sg"
                    Me.ScriptGuid = dataNode.InnerText
                Case "sf"
                    ' Overwrites every flag bit at once, including the ones that
                    ' InitializeScriptDataSet had reset.
                    Me._scriptFlags = CInt(dataNode.InnerText)
                Case "sp"
                    Me.ScriptParamters = dataNode.InnerText
            End Select

            dataNode = dataNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Wraps the compact form in a PackedScript root element; RevertFromXmlString reverses it.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim xd As New XmlDocument()
        Dim packedNode As XmlElement
        packedNode = xd.CreateElement("PackedScript")
        xd.AppendChild(packedNode)
        StoreInXmlNode(packedNode, xd)
        Return xd.OuterXml
    End Function

    ''' <summary>
    ''' Passes the document root to RetrieveFromXmlNode without checking its name, so any root whose
    ''' children use the compact element names will load.
    ''' </summary>
    Public Sub RevertFromXmlDocument(ByVal xmlDoc As XmlDocument)
        Dim packedNode As XmlElement
        packedNode = xmlDoc.DocumentElement
        Dim firstNode As XmlNode = packedNode.FirstChild
        RetrieveFromXmlNode(packedNode)
    End Sub

    ''' <summary>
    ''' LoadXml throws XmlException for text that is not well-formed, before any field of this
    ''' object is changed.
    ''' </summary>
    Public Sub RevertFromXmlString(ByVal xmlString As String)
        Dim xd As New XmlDocument()
        xd.LoadXml(xmlString)
        Me.RevertFromXmlDocument(xd)
    End Sub

    ''' <summary>
    ''' Filters step rows by Action, e.g. "Action=2" for the then section, and copies each into a
    ''' new ScriptStep. No sort expression is passed to Select, so callers needing execution order
    ''' should order the result by SortOrder.
    ''' </summary>
    Public Function GetScriptStepsForFunctionType(ByVal functionType As FunctionTypes) As List(Of ScriptStep)
        Dim findString As String = String.Format("{0}={1}", PackedScript.ScriptStepsTableAction, CInt(functionType))
        Dim foundSteps() As DataRow = Me.DoFunctionSearch(findString)
        Dim outSteps As New List(Of ScriptStep)

        For Each stepRow As DataRow In foundSteps
            Dim s As New ScriptStep
            ' CInt also accepts the numeric text that ReadXml leaves in columns whose type it
            ' inferred as string.
            s.FunctionType = CInt(stepRow.Item(Me.ScriptStepsTableAction))
            s.FunctionId = CInt(stepRow.Item(Me.ScriptStepsTableFunctionId))
            s.ParamOne = stepRow.Item(Me.ScriptStepsTableParamOne).ToString
            s.ParamTwo = stepRow.Item(Me.ScriptStepsTableParamTwo).ToString
            s.ParamThree = stepRow.Item(Me.ScriptStepsTableParamThree).ToString
            s.ParamFour = stepRow.Item(Me.ScriptStepsTableParamFour).ToString
            s.ParamFive = stepRow.Item(Me.ScriptStepsTableParamFive).ToString
            s.SortOrder = If(IsDBNull(stepRow.Item(Me.ScriptStepsTableParamSort)), 0, CInt(stepRow.Item(Me.ScriptStepsTableParamSort)))
            ' CBool accepts both integers and numeric text: "1" gives True and "0" gives False.
            s.ContinueOnFailure = If(IsDBNull(stepRow.Item(Me.ScriptStepsTableParamContinue)), False, CBool(stepRow.Item(Me.ScriptStepsTableParamContinue)))
            s.OsLimit = If(IsDBNull(stepRow.Item(Me.ScriptStepsTableParamOsLimit)), 0, CInt(stepRow.Item(Me.ScriptStepsTableParamOsLimit)))
            ' A missing or DBNull Indentation gives 0 through GetIndentationValue.
            s.IndentationCount = GetIndentationValue(stepRow)
            outSteps.Add(s)
        Next
        Return outSteps
    End Function

    ''' <summary>
    ''' Validates comparerCode before delegating: non-numeric text throws, and a number without a
    ''' dictionary entry throws. "2" selects Equals, "12" throws, and "2.7" passes IsNumeric and
    ''' rounds through CInt to 3, which selects NotEquals.
    ''' </summary>
    Public Shared Function DoComparison(ByVal v1 As String, ByVal comparerCode As String, ByVal v2 As String, Optional ByVal noBlankExistsCheck As Boolean = False) As Boolean
        If Not IsNumeric(comparerCode) Then Throw New Exception(String.Format("Non-numeric comparer: `{0}`", comparerCode))
        If Not ComparerLookupDictionary.ContainsKey(CInt(comparerCode)) Then Throw New Exception(String.Format("Invalid comparer: `{0}`  dictionary count: {1}", comparerCode, ComparerLookupDictionary.Count))
        Dim comparer As EvvaLinComparer.Comparers = ComparerLookupDictionary.Item(CInt(comparerCode))
        Return EvvaLinComparer.DoComparison(v1, comparer, v2, noBlankExistsCheck, False)
    End Function

    ''' <summary>
    ''' Evaluates the same 0 to 11 comparer codes without the dictionary. Any exception, such as
    ''' Value1 being Nothing, is swallowed and gives False, and so does any unknown CompareType.
    ''' </summary>
    Public Shared Function LegacyDoComparison(ByVal Value1 As String, ByVal CompareType As Integer, ByVal Value2 As String, Optional ByVal NoBlankExistsCheck As Boolean = False) As Boolean

        Try
            Select Case CompareType
                ' Exists: by default a blank Value1 does not exist, but with NoBlankExistsCheck
                ' only the database error text counts as missing, so "" returns True.
                Case 0
                    If (NoBlankExistsCheck = True) Then
                        If (Value1.Trim() <> DATABASE_ERROR_STRING) Then
                            Return True
                        End If
                    Else
                        If (Value1.Length > 0) Then
                            If (Value1.Trim <> DATABASE_ERROR_STRING) Then
                                Return True
                            End If
                        End If
                    End If

                ' Missing mirrors Exists: a blank Value1 is missing only when NoBlankExistsCheck
                ' is False, while " -9999 " is missing either way.
                Case 1
                    If (NoBlankExistsCheck = True) Then
                        If (Value1.Trim() = DATABASE_ERROR_STRING) Then
                            Return True
                        End If
                    Else
                        If (Value1.Length = 0) Or (Value1.Trim = DATABASE_ERROR_STRING) Then
                            Return True
                        End If
                    End If
                ' Equals compares numerically when both values are numeric ("1.0" equals "1"),
                ' then as dates when both parse as dates, and otherwise as trimmed text ignoring
                ' case ("Abc " equals "abc").
                Case 2
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If (CDbl(Value1.Trim) = CDbl(Value2.Trim)) Then Return True
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If (CDate(Value1.Trim) = CDate(Value2.Trim)) Then Return True
                    Else
                        If (Value1.ToLower.Trim = Value2.ToLower.Trim) Then Return True
                    End If
                Case 3
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If (CDbl(Value1.Trim) <> CDbl(Value2.Trim)) Then Return True
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If (CDate(Value1.Trim) <> CDate(Value2.Trim)) Then Return True
                    Else
                        If (Value1.ToLower.Trim <> Value2.ToLower.Trim) Then Return True
                    End If
                ' Ordering codes 4 to 7 only compare numbers or dates; two plain strings such as
                ' "abc" and "abd" fall through and give False.
                Case 4
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If (CDbl(Value1.Trim) < CDbl(Value2.Trim)) Then Return True
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If (CDate(Value1.Trim) < CDate(Value2.Trim)) Then Return True
                    End If
                Case 5
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If (CDbl(Value1.Trim) <= CDbl(Value2.Trim)) Then Return True
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If (CDate(Value1.Trim) <= CDate(Value2.Trim)) Then Return True
                    End If
                Case 6
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If (CDbl(Value1.Trim) > CDbl(Value2.Trim)) Then Return True
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If (CDate(Value1.Trim) > CDate(Value2.Trim)) Then Return True
                    End If
                Case 7
                    If (IsNumeric(Value1) And IsNumeric(Value2)) Then
                        If (CDbl(Value1.Trim) >= CDbl(Value2.Trim)) Then Return True
                    ElseIf (IsDate(Value1) And IsDate(Value2)) Then
                        If (CDate(Value1.Trim) >= CDate(Value2.Trim)) Then Return True
                    End If
                ' Only Value2 is trimmed, and both sides are lowercased: "Hello World" contains "
                ' WORLD ". An empty or all-blank Value2 becomes "", which IndexOf finds at 0, so
                ' the result is True.
                Case 8
                    If (Value1.ToLower.IndexOf(Value2.ToLower.Trim) > -1) Then
                        Return True
                    End If
                Case 9
                    If (Value1.ToLower.IndexOf(Value2.ToLower.Trim) = -1) Then
                        Return True
                    End If
                ' Value2 is a comma-separated list compared trimmed and ignoring case: "Red" is in
                ' "blue, red" but not in "blue; red".
                Case 10
                    Dim v2Array As String() = Split(Value2, ",")
                    For Each searchVal As String In v2Array
                        If (Value1.ToLower.Trim = searchVal.ToLower.Trim) Then Return True
                    Next
                ' NotInSet returns False at the first match and True only after every list item
                ' has been checked.
                Case 11
                    Dim v2Array As String() = Split(Value2, ",")
                    For Each searchVal As String In v2Array
                        If (Value1.ToLower.Trim = searchVal.ToLower.Trim) Then Return False
                    Next
                    Return True
            End Select
        Catch ex As Exception
        End Try
        ' Reached when a case's test fails, when the type is unknown, or after a swallowed
        ' exception, so every non-match gives False.
        Return False
    End Function

End Class
