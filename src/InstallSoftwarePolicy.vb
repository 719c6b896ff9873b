' Turns an install-software schedule into a flat XML string and reads it back, and compares two
' such schedules value by value. ConvertToXml writes one child element per constant under an
' "InstallSoftwarePolicy" root, and RevertFromXmlNode matches child element names against the same
' constants. The schedule values (Day, StartTime, Duration and the like) are not declared here, so
' they come from SchedulePolicyBase, and this class adds its own settings beside them. Equals
' checks the same 24 values that the XML carries, so a round trip should yield an equal object.
' Option Strict On is why every string read needs an explicit CInt, CBool or parse.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Xml

''' <summary>
''' The class has no constructor of its own, so a new instance starts at zero, False and empty
''' strings. Inherited values keep whatever SchedulePolicyBase gives them.
''' </summary>
Public Class InstallSoftwarePolicy
    Inherits SchedulePolicyBase

    ''' <summary>
    ''' These constants are the XML element names, and ConvertToXml and RevertFromXmlNode both rely
    ''' on them. Changing a value means XML saved earlier will no longer be recognized, because
    ''' unknown names are skipped when reading.
    ''' </summary>
    Public Const UPDATE_MODE As String = "c1"
    Public Const POLICY_DAY As String = "c2"
    Public Const START_TIME As String = "c3"
    Public Const POLICY_DURATION As String = "c4"
    Public Const CUSTOM_ACTION As String = "c5"
    Public Const POLICY_DATES As String = "c6"
    Public Const MONTHLY_OCCURRENCE As String = "c7"
    Public Const LAST_DAY As String = "c8"
    Public Const POLICY_OCCURRENCE As String = "c9"
    Public Const CUSTOM_DAYS As String = "c10"
    Public Const POLICY_OPTIONS As String = "c11"
    Public Const POLICY_UPTIME As String = "c12"
    Public Const POLICY_CVSS As String = "c13"
    Public Const PROMPT_INTERVAL As String = "c14"
    Public Const REBOOT_DEADLINE As String = "c15"
    Public Const SOFTWARE_UPDATE_MESSAGE As String = "c16"
    Public Const IS_THIRD_PARTY As String = "c17"
    Public Const BEFORE_SCRIPT As String = "c18"
    Public Const AFTER_SCRIPT As String = "c19"
    Public Const DAYS_AFTER As String = "c20"
    Public Const SERVICE_BRANCH As String = "c21"
    Public Const FEATURE_UPDATES_DELAY As String = "c22"
    Public Const QUALITY_UPDATES_DELAY As String = "c23"
    Public Const IN_DAYTIME_PATCHING As String = "c24"

    Private _UpdateMode As Integer
    Private _Options As Integer
    Private _Uptime As Integer
    Private _CVSS As Double
    Private _PromptInterval As Integer
    Private _RebootDeadline As Integer
    ''' <summary>
    ''' The string fields start as empty strings rather than Nothing. A fresh instance can then be
    ''' serialized, and AfterScript.Equals and BeforeScript.Equals in Equals can run, without a null
    ''' value.
    ''' </summary>
    Private _SoftwareUpdateMessage As String = ""
    Private _IsThirdParty As Boolean
    Private _BeforeScript As String = ""
    Private _AfterScript As String = ""
    Private _ServiceBranch As Integer
    Private _FeatureUpdatesDelay As Integer
    Private _QualityUpdatesDelay As Integer
    Private _InDaytimePatching As Boolean


    ''' <summary>
    ''' Appends one child element holding text to parentNode. The element is created from doc, and
    ''' doc must own parentNode, or AppendChild throws.
    ''' </summary>
    Public Shared Sub AddNodeAndData(ByVal nodeName As String, ByVal nodeValue As String, ByVal parentNode As XmlElement, ByVal doc As XmlDocument)
        Dim newElem As XmlElement = doc.CreateElement(nodeName)
        ' Assigning InnerText stores the value as text, so characters such as < or & in a script
        ' or message are escaped and come back unchanged when InnerText is read.
        newElem.InnerText = nodeValue
        parentNode.AppendChild(newElem)
    End Sub

    ''' <summary>
    ''' Like the other properties here, this one stores the value as given, with no range check. Any
    ''' integer read from XML is accepted.
    ''' </summary>
    Public Property UpdateMode() As Integer
        Get
            Return _UpdateMode
        End Get
        Set(ByVal value As Integer)
            _UpdateMode = value
        End Set
    End Property

    Public Property Options() As Integer
        Get
            Return _Options
        End Get
        Set(ByVal value As Integer)
            _Options = value
        End Set
    End Property

    Public Property Uptime() As Integer
        Get
            Return _Uptime
        End Get
        Set(ByVal value As Integer)
            _Uptime = value
        End Set
    End Property

    Public Property CVSS() As Double
        Get
            Return _CVSS
        End Get
        Set(ByVal value As Double)
            _CVSS = value
        End Set
    End Property

    Public Property PromptInterval() As Integer
        Get
            Return _PromptInterval
        End Get
        Set(ByVal value As Integer)
            _PromptInterval = value
        End Set
    End Property

    Public Property RebootDeadline() As Integer
        Get
            Return _RebootDeadline
        End Get
        Set(ByVal value As Integer)
            _RebootDeadline = value
        End Set
    End Property

    Public Property SoftwareUpdateMessage As String
        Get
            Return _SoftwareUpdateMessage
        End Get
        Set(ByVal value As String)
            _SoftwareUpdateMessage = value
        End Set
    End Property

    Public Property IsThirdParty As Boolean
        Get
            Return _IsThirdParty
        End Get
        Set(ByVal value As Boolean)
            _IsThirdParty = value
        End Set
    End Property

    Public Property BeforeScript As String
        Get
            Return _BeforeScript
        End Get
        Set(ByVal value As String)
            _BeforeScript = value
        End Set
    End Property

    Public Property AfterScript As String
        Get
            Return _AfterScript
        End Get
        Set(ByVal value As String)
            _AfterScript = value
        End Set
    End Property

    Public Property ServiceBranch As Integer
        Get
            Return _ServiceBranch
        End Get
        Set(value As Integer)
            _ServiceBranch = value
        End Set
    End Property

    Public Property FeatureUpdatesDelay As Integer
        Get
            Return _FeatureUpdatesDelay
        End Get
        Set(value As Integer)
            _FeatureUpdatesDelay = value
        End Set
    End Property

    Public Property QualityUpdatesDelay As Integer
        Get
            Return _QualityUpdatesDelay
        End Get
        Set(value As Integer)
            _QualityUpdatesDelay = value
        End Set
    End Property

    Public Property InDaytimePatching As Boolean
        Get
            Return _InDaytimePatching
        End Get
        Set(value As Boolean)
            _InDaytimePatching = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new document on every call and writes all 24 values in a fixed order. The reader
    ''' does not depend on that order.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim xmlDOC As XmlDocument = New XmlDocument()
        ' This root name is not checked when reading, because RevertFromXmlNode only looks at the
        ' children of the node it is given.
        Dim xmlEle As XmlElement = xmlDOC.CreateElement("InstallSoftwarePolicy")
        xmlDOC.AppendChild(xmlEle)

        AddNodeAndData(UPDATE_MODE, UpdateMode.ToString(), xmlEle, xmlDOC)

        ' Day through DaysAfter are inherited values. Their text form comes from their own
        ' ToString, so the reader must be able to convert that text back with CInt or CBool.
        AddNodeAndData(POLICY_DAY, Day.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(START_TIME, StartTime.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(POLICY_DURATION, Duration.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(CUSTOM_ACTION, CustomAction.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(POLICY_DATES, Dates.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(MONTHLY_OCCURRENCE, MonthlyOccurrence.ToString(), xmlEle, xmlDOC)

        ' LastDay is read back with CBool. CBool accepts both "True"/"False" and numeric text such
        ' as "1", so its ToString output must be one of those forms.
        AddNodeAndData(LAST_DAY, LastDay.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(POLICY_OCCURRENCE, Occurrence.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(CUSTOM_DAYS, CustomDays.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(POLICY_OPTIONS, Options.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(POLICY_UPTIME, Uptime.ToString(), xmlEle, xmlDOC)
        ' Written and read with the invariant culture, so 7.5 stays "7.5" under any culture.
        AddNodeAndData(POLICY_CVSS, CVSS.ToString(Globalization.CultureInfo.InvariantCulture), xmlEle, xmlDOC)
        AddNodeAndData(PROMPT_INTERVAL, PromptInterval.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(REBOOT_DEADLINE, RebootDeadline.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(SOFTWARE_UPDATE_MESSAGE, SoftwareUpdateMessage, xmlEle, xmlDOC)
        ' Booleans of this class are written as "1" or "0". CBool("1") gives True and CBool("0")
        ' gives False when they are read back.
        AddNodeAndData(IS_THIRD_PARTY, If(IsThirdParty = True, "1", "0"), xmlEle, xmlDOC)
        AddNodeAndData(BEFORE_SCRIPT, BeforeScript, xmlEle, xmlDOC)
        AddNodeAndData(AFTER_SCRIPT, AfterScript, xmlEle, xmlDOC)
        AddNodeAndData(DAYS_AFTER, DaysAfter.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(SERVICE_BRANCH, ServiceBranch.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(FEATURE_UPDATES_DELAY, FeatureUpdatesDelay.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(QUALITY_UPDATES_DELAY, QualityUpdatesDelay.ToString(), xmlEle, xmlDOC)
        AddNodeAndData(IN_DAYTIME_PATCHING, If(InDaytimePatching, "1", "0"), xmlEle, xmlDOC)

        ' OuterXml has no XML declaration. For example, a fresh instance begins
        ' "<InstallSoftwarePolicy><c1>0</c1><c2>".
        ConvertToXml = xmlDOC.OuterXml
    End Function

    ''' <summary>
    ''' Expects the root element itself, for example XmlDocument.DocumentElement after loading
    ''' ConvertToXml's output. If the XmlDocument is passed instead, its only child is the root
    ''' element, whose name matches no case, so nothing is set.
    ''' </summary>
    Public Sub RevertFromXmlNode(ByVal xmlNod As XmlNode)
        Dim n As XmlNode
        ' Walks the direct children only. An element that is missing leaves the current value
        ' untouched. If a name repeats, the last one wins. Comments, or any node whose name is not
        ' a constant, are ignored.
        n = xmlNod.FirstChild
        Do While Not (n Is Nothing)
            ' A conversion failure throws out of this method, and values assigned from earlier
            ' siblings stay assigned, so the object can end up partly updated. Empty text also
            ' throws for the numeric and Boolean cases.
            Select Case n.Name
                Case UPDATE_MODE
                    Me.UpdateMode = CInt(n.InnerText)
                Case POLICY_DAY
                    Me.Day = CInt(n.InnerText())
                Case START_TIME
                    Me.StartTime = CInt(n.InnerText)
                Case POLICY_DURATION
                    Me.Duration = CInt(n.InnerText)
                Case CUSTOM_ACTION
                    Me.CustomAction = CInt(n.InnerText)
                Case POLICY_DATES
                    Me.Dates = CInt(n.InnerText)
                Case MONTHLY_OCCURRENCE
                    Me.MonthlyOccurrence = CInt(n.InnerText())
                Case LAST_DAY
                    Me.LastDay = CBool(n.InnerText)
                Case POLICY_OCCURRENCE
                    Me.Occurrence = CInt(n.InnerText)
                Case CUSTOM_DAYS
                    Me.CustomDays = CInt(n.InnerText)
                Case POLICY_OPTIONS
                    Me.Options = CInt(n.InnerText())
                Case POLICY_UPTIME
                    Me.Uptime = CInt(n.InnerText())
                Case POLICY_CVSS
                    Me.CVSS = Double.Parse(n.InnerText(), Globalization.CultureInfo.InvariantCulture)
                Case PROMPT_INTERVAL
                    Me.PromptInterval = CInt(n.InnerText())
                Case REBOOT_DEADLINE
                    Me.RebootDeadline = CInt(n.InnerText)
                Case SOFTWARE_UPDATE_MESSAGE
                    ' Strings are taken as they are, so an empty element gives an empty string,
                    ' never Nothing.
                    Me.SoftwareUpdateMessage = n.InnerText
                Case IS_THIRD_PARTY
                    Me.IsThirdParty = CBool(n.InnerText)
                Case BEFORE_SCRIPT
                    Me.BeforeScript = n.InnerText
                Case AFTER_SCRIPT
                    Me.AfterScript = n.InnerText
                Case DAYS_AFTER
                    Me.DaysAfter = CInt(n.InnerText)
                Case SERVICE_BRANCH
                    ' Convert.ToInt32 rejects text with a decimal point. CInt, used in the other
                    ' cases, accepts it and rounds, so "2.6" would fail here but become 3 under
                    ' CInt.
                    Me.ServiceBranch = Convert.ToInt32(n.InnerText)
                Case FEATURE_UPDATES_DELAY
                    Me.FeatureUpdatesDelay = Convert.ToInt32(n.InnerText)
                Case QUALITY_UPDATES_DELAY
                    Me.QualityUpdatesDelay = Convert.ToInt32(n.InnerText)
                Case IN_DAYTIME_PATCHING
                    Me.InDaytimePatching = CBool(n.InnerText)
            End Select
            ' NextSibling returns Nothing after the last child, which ends the loop.
            n = n.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Compares the same 24 values that ConvertToXml writes and stops at the first difference. Any
    ''' exception counts as "not equal".
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As [Object]) As Boolean
        Try
            ' If obj is another type, CType throws and the Catch returns False. If obj is Nothing,
            ' b is Nothing, the first b.Day throws, and the result is also False.
            Dim b As InstallSoftwarePolicy = CType(obj, InstallSoftwarePolicy)
            If Day <> b.Day Then
                Return False
            ElseIf StartTime <> b.StartTime Then
                Return False
            ElseIf Duration <> b.Duration Then
                Return False
            ElseIf CustomAction <> b.CustomAction Then
                Return False
            ElseIf Dates <> b.Dates Then
                Return False
            ElseIf MonthlyOccurrence <> b.MonthlyOccurrence Then
                Return False
            ElseIf LastDay <> b.LastDay Then
                Return False
            ElseIf Occurrence <> b.Occurrence Then
                Return False
            ElseIf CustomDays <> b.CustomDays Then
                Return False
            ElseIf Not DaysAfter = b.DaysAfter Then
                Return False
            ElseIf Not AfterScript.Equals(b.AfterScript) Then
                Return False
            ElseIf Not BeforeScript.Equals(b.BeforeScript) Then
                Return False
            ElseIf Not CVSS = b.CVSS Then
                Return False
            ElseIf Not FeatureUpdatesDelay = b.FeatureUpdatesDelay Then
                Return False
            ElseIf Not QualityUpdatesDelay = b.QualityUpdatesDelay Then
                Return False
            ElseIf Not IsThirdParty = b.IsThirdParty Then
                Return False
            ElseIf Not Options = b.Options Then
                Return False
            ElseIf Not PromptInterval = b.PromptInterval Then
                Return False
            ElseIf Not RebootDeadline = b.RebootDeadline Then
                Return False
            ElseIf Not ServiceBranch = b.ServiceBranch Then
                Return False
            ElseIf Not SoftwareUpdateMessage = b.SoftwareUpdateMessage Then
                Return False
            ElseIf Not UpdateMode = b.UpdateMode Then
                Return False
            ElseIf Not Uptime = b.Uptime Then
                Return False
            ElseIf Not InDaytimePatching = b.InDaytimePatching Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
