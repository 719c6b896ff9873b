' Holds the settings of one web server entry, where ServerId 0 marks the global entry. Equals
' compares only the settings and ignores Id, ServerId and FriendlyName. MergeConfiguration uses
' Equals to decide whether to fold a second entry into the first. The merge changes the target in
' place: flags are OR-ed, the sign-up time limit takes the smaller value, the log size takes the
' larger, and the blacklists are joined. FriendlyName and ToString both rely on IsGlobal, so the
' "Global" label comes from ServerId and not from the stored name.
Imports System.Linq

Namespace Configuration.Models
    Public Class WebServerConfiguration
        ''' <summary>
        ''' Set only by the constructors and exposed read-only, so an entry keeps the row it was
        ''' built for.
        ''' </summary>
        Private _id As Integer = 0
        ''' <summary>
        ''' Backing value for FriendlyName; the getter ignores it while ServerId is 0.
        ''' </summary>
        Private _friendlyName As String
        Public ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property
        Public Property ServerId As Integer
        Public Property LogAllRequestTimeTake As Boolean
        Public Property LogLoginErrors As Boolean
        Public Property EnableASPDebug As Boolean
        Public Property EnableMobileDebug As Boolean
        Public Property EnableVerboseDebug As Boolean
        Public Property LogAllSQL As Boolean
        Public Property EnableMaxLogSize As Boolean
        Public Property MaxLogSize As Integer
        Public Property EnableMacSignup As Boolean
        Public Property MACSignUpTimeLimit As Integer
        Public Property MACSignUpBlackList As String
        Public Property LocationToIpMapping As Boolean
        Public Property ResignUpAgentsWithBadPassword As Boolean
        Public Property UninstallMissingAgents As Boolean
        Public Property AutoDeleteOnUninstall As Boolean
        Public Property AllowNativeLinuxAgents As Boolean
        Public Property ShowDefaultDeployment As Boolean
        Public Property EnableBlacklistEmptyMACSignup As Boolean
        Public Property FriendlyName As String
            Get
                ' While ServerId is 0, the getter returns "Global" whatever was stored, so a name
                ' set on a global entry cannot be read back until ServerId changes.
                If (IsGlobal()) Then
                    Return "Global"
                End If
                Return _friendlyName
            End Get
            Set(value As String)
                _friendlyName = value
            End Set
        End Property

        ''' <summary>
        ''' Every setting starts at its default: False, 0, or Nothing for the two strings.
        ''' </summary>
        Public Sub New(id As Integer)
            _id = id
        End Sub
        ''' <summary>
        ''' Copies the Id, the settings and ServerId, so Update on the copy writes the same row.
        ''' FriendlyName is read through its getter, so copying a global entry stores "Global" as the
        ''' name.
        ''' </summary>
        Public Sub New(config As WebServerConfiguration)
            _id = config.Id
            ServerId = config.ServerId
            AllowNativeLinuxAgents = config.AllowNativeLinuxAgents
            AutoDeleteOnUninstall = config.AutoDeleteOnUninstall
            EnableASPDebug = config.EnableASPDebug
            EnableMacSignup = config.EnableMacSignup
            EnableMaxLogSize = config.EnableMaxLogSize
            EnableMobileDebug = config.EnableMobileDebug
            EnableVerboseDebug = config.EnableVerboseDebug
            LocationToIpMapping = config.LocationToIpMapping
            LogAllRequestTimeTake = config.LogAllRequestTimeTake
            LogAllSQL = config.LogAllSQL
            LogLoginErrors = config.LogLoginErrors
            MACSignUpBlackList = config.MACSignUpBlackList
            MACSignUpTimeLimit = config.MACSignUpTimeLimit
            MaxLogSize = config.MaxLogSize
            ResignUpAgentsWithBadPassword = config.ResignUpAgentsWithBadPassword
            ShowDefaultDeployment = config.ShowDefaultDeployment
            UninstallMissingAgents = config.UninstallMissingAgents
            EnableBlacklistEmptyMACSignup = config.EnableBlacklistEmptyMACSignup
            FriendlyName = config.FriendlyName
        End Sub

        ''' <summary>
        ''' Only the ServerId decides this; Id plays no part.
        ''' </summary>
        Public Function IsGlobal() As Boolean
            Return (ServerId = 0)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Requires the exact type, so an instance of a derived class never equals a base
            ' instance.
            If (obj Is Nothing) OrElse Not (obj.[GetType]() Is GetType(WebServerConfiguration)) Then
                Return False
            End If
            Dim other = DirectCast(obj, WebServerConfiguration)
            ' Compares 18 settings and none of the identity fields, so two different servers with
            ' identical settings are equal. This is what lets MergeConfiguration skip a merge.
            Return (AllowNativeLinuxAgents = other.AllowNativeLinuxAgents AndAlso AutoDeleteOnUninstall = other.AutoDeleteOnUninstall AndAlso EnableASPDebug = other.EnableASPDebug AndAlso EnableMacSignup = other.EnableMacSignup AndAlso EnableMaxLogSize = other.EnableMaxLogSize AndAlso EnableMobileDebug = other.EnableMobileDebug AndAlso EnableVerboseDebug = other.EnableVerboseDebug AndAlso LocationToIpMapping = other.LocationToIpMapping AndAlso LogAllRequestTimeTake = other.LogAllRequestTimeTake AndAlso LogAllSQL = other.LogAllSQL AndAlso LogLoginErrors = other.LogLoginErrors AndAlso MACSignUpBlackList = other.MACSignUpBlackList AndAlso MACSignUpTimeLimit = other.MACSignUpTimeLimit AndAlso MaxLogSize = other.MaxLogSize AndAlso ResignUpAgentsWithBadPassword = other.ResignUpAgentsWithBadPassword AndAlso ShowDefaultDeployment = other.ShowDefaultDeployment AndAlso EnableBlacklistEmptyMACSignup = other.EnableBlacklistEmptyMACSignup AndAlso UninstallMissingAgents = other.UninstallMissingAgents)
        End Function
        ''' <summary>
        ''' Returns the target instance itself after changing it. Both arguments must be
        ''' non-Nothing, and both blacklists must be non-Nothing, or the merge throws.
        ''' </summary>
        Public Shared Function MergeConfiguration(targetConfiguration As WebServerConfiguration, optionalConfiguration As WebServerConfiguration) As WebServerConfiguration
            ' Skipping equal settings keeps the blacklist from doubling: merging "a,b" into an
            ' equal "a,b" would otherwise give "a,b,a,b".
            If Not targetConfiguration.Equals(optionalConfiguration) Then
                ' Each flag uses OR, so a flag that is on in either entry stays on.
                targetConfiguration.AllowNativeLinuxAgents = (targetConfiguration.AllowNativeLinuxAgents OrElse optionalConfiguration.AllowNativeLinuxAgents)
                targetConfiguration.AutoDeleteOnUninstall = (targetConfiguration.AutoDeleteOnUninstall OrElse optionalConfiguration.AutoDeleteOnUninstall)
                targetConfiguration.EnableASPDebug = (targetConfiguration.EnableASPDebug OrElse optionalConfiguration.EnableASPDebug)
                targetConfiguration.EnableMacSignup = (targetConfiguration.EnableMacSignup OrElse optionalConfiguration.EnableMacSignup)
                targetConfiguration.EnableMaxLogSize = (targetConfiguration.EnableMaxLogSize OrElse optionalConfiguration.EnableMaxLogSize)
                targetConfiguration.EnableMobileDebug = (targetConfiguration.EnableMobileDebug OrElse optionalConfiguration.EnableMobileDebug)
                targetConfiguration.EnableVerboseDebug = (targetConfiguration.EnableVerboseDebug OrElse optionalConfiguration.EnableVerboseDebug)
                targetConfiguration.LocationToIpMapping = (targetConfiguration.LocationToIpMapping OrElse optionalConfiguration.LocationToIpMapping)
                targetConfiguration.LogAllRequestTimeTake = (targetConfiguration.LogAllRequestTimeTake OrElse optionalConfiguration.LogAllRequestTimeTake)
                targetConfiguration.LogAllSQL = (targetConfiguration.LogAllSQL OrElse optionalConfiguration.LogAllSQL)
                targetConfiguration.LogLoginErrors = (targetConfiguration.LogLoginErrors OrElse optionalConfiguration.LogLoginErrors)
                ' Strips outer commas from each list and drops blank parts before joining. For
                ' example, ",a," and "" gives "a", and "a,b" with "b" gives "a,b,b" because
                ' entries are not de-duplicated.
                targetConfiguration.MACSignUpBlackList = String.Join(",", {targetConfiguration.MACSignUpBlackList.Trim(","c), optionalConfiguration.MACSignUpBlackList.Trim(","c)}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToArray())
                ' The stricter limit wins: 30 and 10 give 10, and a 0 on either side gives 0.
                targetConfiguration.MACSignUpTimeLimit = Math.Min(targetConfiguration.MACSignUpTimeLimit, optionalConfiguration.MACSignUpTimeLimit)
                ' The larger cap wins: 100 and 500 give 500.
                targetConfiguration.MaxLogSize = Math.Max(targetConfiguration.MaxLogSize, optionalConfiguration.MaxLogSize)
                targetConfiguration.ResignUpAgentsWithBadPassword = (targetConfiguration.ResignUpAgentsWithBadPassword OrElse optionalConfiguration.ResignUpAgentsWithBadPassword)
                targetConfiguration.ShowDefaultDeployment = (targetConfiguration.ShowDefaultDeployment OrElse optionalConfiguration.ShowDefaultDeployment)
                targetConfiguration.UninstallMissingAgents = (targetConfiguration.UninstallMissingAgents OrElse optionalConfiguration.UninstallMissingAgents)
                targetConfiguration.EnableBlacklistEmptyMACSignup = (targetConfiguration.EnableBlacklistEmptyMACSignup OrElse optionalConfiguration.EnableBlacklistEmptyMACSignup)
            End If
            Return targetConfiguration
        End Function
        Public Overrides Function ToString() As String
            ' A global entry always has the name "Global", so this branch is reached only by
            ' non-global entries with a blank name. For example, ServerId 5 with no name gives
            ' "5".
            If String.IsNullOrWhiteSpace(FriendlyName) Then
                Return CStr(ServerId)
            Else
                If IsGlobal() Then
                    Return FriendlyName
                Else
                    ' For example, "Web1" with ServerId 3 gives "Web1 (3)".
                    Return FriendlyName & " (" & ServerId & ")"
                End If
            End If

        End Function
    End Class
End Namespace
