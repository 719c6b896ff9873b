' Holds the reboot settings of a schedule policy and round-trips them through a flat XML string.
' ConvertToXml writes each reboot field and each inherited schedule field from SchedulePolicyBase
' as one child element under a RebootPolicy root, naming the elements with the short c-codes
' declared below. RevertFromXmlDocument reads those children back by the same codes. Equals
' compares exactly the fields that are serialized. The code constants are the only link between
' writer and reader, so changing one stops XML written earlier from being read into that property.
Imports System.Xml

Public Class RebootPolicy
    Inherits SchedulePolicyBase

    Public Const ID As Integer = 1

    ''' <summary>
    ''' Element names for the XML form. Each code maps to exactly one property in both ConvertToXml
    ''' and RevertFromXmlDocument, and codes must stay unique because the reader dispatches on the
    ''' element name alone.
    ''' </summary>
    Public Const REBOOT_MODE As String = "c1" ' 0 - reboot user selectable, 1 - reboot default
    Public Const DEADLINE_PROMPT_DURATION As String = "c2"
    Public Const REBOOT_ACTION As String = "c3" ' Restart, Hibernate
    Public Const EXTENDED_REBOOT As String = "c4"

    Public Const POLICY_DAY As String = "c5"
    Public Const START_TIME As String = "c6"
    Public Const POLICY_DURATION As String = "c7"

    Public Const CUSTOM_ACTION As String = "c8"
    Public Const POLICY_DATES As String = "c9"
    Public Const MONTHLY_OCCURRENCE As String = "c10"
    Public Const LAST_DAY As String = "c11"
    Public Const POLICY_OCCURRENCE As String = "c12"
    Public Const CUSTOM_DAYS As String = "c13"
    Public Const POLICY_OPTIONS As String = "c14"

    Public Const IGNORE_TIME As String = "c15"

    Public Const REBOOT_ALERT As String = "c16"
    Public Const REBOOT_TICKET_CATEGORY As String = "c17"
    Public Const REBOOT_REPORT_CATEGORY As String = "c18"

    Public Const SERVER_ALERT_MESSAGE As String = "c19"
    Public Const PROMPT_INTERVAL As String = "c20"
    Public Const REBOOT_DEADLINE As String = "c21"
    Public Const WORKSTATION_SUPPRESSED_OPTIONS As String = "c22"

    Public Const REBOOT_MESSAGE As String = "c23"
    Public Const DEADLINE_MESSAGE As String = "c24"
    Public Const BEFORE_SCRIPT As String = "c25"
    Public Const AFTER_SCRIPT As String = "c26"


    ''' <summary>
    ''' Creates an element named nodeName in doc, sets its text and appends it to parentNode. doc
    ''' must be the document that owns parentNode, because XmlNode.AppendChild rejects nodes created
    ''' by another document. Setting InnerText stores the value as text, so characters such as &lt;
    ''' or &amp; in messages or scripts are escaped on output rather than parsed as markup.
    ''' </summary>
    Public Shared Sub AddNodeAndData(nodeName As String, nodeValue As String, parentNode As XmlElement, doc As XmlDocument)
        Dim node = doc.CreateElement(nodeName)
        node.InnerText = nodeValue
        parentNode.AppendChild(node)
    End Sub

    Public Property RebootMode As Integer
    Public Property DeadlinePromptDuration As Integer
    Public Property RebootAction As Integer
    Public Property ExtendReboot As Integer
    Public Property Options As Integer
    Public Property IgnoreTime As Integer
    Public Property RebootAlert As Integer
    Public Property RebootTicketCategory As Integer
    Public Property RebootReportCategory As Integer
    ''' <summary>
    ''' String properties start as empty strings rather than Nothing, so Equals can call .Equals on
    ''' them unless a caller assigns Nothing.
    ''' </summary>
    Public Property ServerAlertMessage As String = ""
    Public Property PromptInterval As Integer
    Public Property RebootDeadline As Integer
    Public Property WorkstationSuppressedOptions As Integer
    Public Property RebootMessage As String = ""
    Public Property DeadlineMessage As String = ""
    Public Property BeforeScript As String = ""
    Public Property AfterScript As String = ""

    ''' <summary>
    ''' Builds a new document on each call, so no state is kept between calls. The result is the
    ''' root element's markup only, without an XML declaration, for example
    ''' &lt;RebootPolicy&gt;&lt;c1&gt;1&lt;/c1&gt;...&lt;/RebootPolicy&gt;, with 26 children in a
    ''' fixed order.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim doc As New XmlDocument
        Dim RootNode = doc.CreateElement("RebootPolicy")
        doc.AppendChild(RootNode)

        'storing members to node
        AddNodeAndData(REBOOT_MODE, RebootMode.ToString(), RootNode, doc)
        AddNodeAndData(DEADLINE_PROMPT_DURATION, DeadlinePromptDuration.ToString(), RootNode, doc)
        AddNodeAndData(REBOOT_ACTION, RebootAction.ToString(), RootNode, doc)
        AddNodeAndData(EXTENDED_REBOOT, ExtendReboot.ToString(), RootNode, doc)

        ' Inherited schedule fields go into the same flat list as the reboot fields. LastDay is a
        ' Boolean, so it is written as True or False and converted back from that text when read.
        AddNodeAndData(POLICY_DAY, Day.ToString(), RootNode, doc)
        AddNodeAndData(START_TIME, StartTime.ToString(), RootNode, doc)
        AddNodeAndData(POLICY_DURATION, Duration.ToString(), RootNode, doc)

        AddNodeAndData(CUSTOM_ACTION, CustomAction.ToString(), RootNode, doc)
        AddNodeAndData(POLICY_DATES, Dates.ToString(), RootNode, doc)
        AddNodeAndData(MONTHLY_OCCURRENCE, MonthlyOccurrence.ToString(), RootNode, doc)
        AddNodeAndData(LAST_DAY, LastDay.ToString(), RootNode, doc)
        AddNodeAndData(POLICY_OCCURRENCE, Occurrence.ToString(), RootNode, doc)
        AddNodeAndData(CUSTOM_DAYS, CustomDays.ToString(), RootNode, doc)
        AddNodeAndData(POLICY_OPTIONS, Options.ToString(), RootNode, doc)

        AddNodeAndData(IGNORE_TIME, IgnoreTime.ToString(), RootNode, doc)

        AddNodeAndData(REBOOT_ALERT, RebootAlert.ToString(), RootNode, doc)
        AddNodeAndData(REBOOT_TICKET_CATEGORY, RebootTicketCategory.ToString(), RootNode, doc)
        AddNodeAndData(REBOOT_REPORT_CATEGORY, RebootReportCategory.ToString(), RootNode, doc)

        AddNodeAndData(SERVER_ALERT_MESSAGE, ServerAlertMessage, RootNode, doc)
        AddNodeAndData(PROMPT_INTERVAL, PromptInterval.ToString(), RootNode, doc)
        AddNodeAndData(REBOOT_DEADLINE, RebootDeadline.ToString(), RootNode, doc)
        AddNodeAndData(WORKSTATION_SUPPRESSED_OPTIONS, WorkstationSuppressedOptions.ToString(), RootNode, doc)

        AddNodeAndData(REBOOT_MESSAGE, RebootMessage, RootNode, doc)
        AddNodeAndData(DEADLINE_MESSAGE, DeadlineMessage, RootNode, doc)
        AddNodeAndData(BEFORE_SCRIPT, BeforeScript, RootNode, doc)
        AddNodeAndData(AFTER_SCRIPT, AfterScript, RootNode, doc)

        Return doc.OuterXml()

    End Function

    ''' <summary>
    ''' Expects the RebootPolicy element itself, not the XmlDocument around it, because only its
    ''' direct children are scanned. Passing the document would find just the root element, match no
    ''' code and change nothing. Unknown element names and whitespace nodes are skipped, and missing
    ''' elements leave the current property value untouched. If a code appears twice, the later
    ''' element wins.
    ''' </summary>
    Public Sub RevertFromXmlDocument(xmlNod As XmlNode)
        Dim node = xmlNod.FirstChild()
        While (node IsNot Nothing)
            Select Case node.Name

                Case REBOOT_MODE
                    ' InnerText is converted to Integer by Visual Basic's implicit conversion.
                    ' Text that is not numeric throws InvalidCastException and ends the loop part
                    ' way, leaving the fields read before it already assigned.
                    RebootMode = node.InnerText
                Case DEADLINE_PROMPT_DURATION
                    DeadlinePromptDuration = node.InnerText
                Case REBOOT_ACTION
                    RebootAction = node.InnerText
                Case EXTENDED_REBOOT
                    ExtendReboot = node.InnerText
                Case POLICY_DAY
                    Day = node.InnerText
                Case START_TIME
                    StartTime = node.InnerText
                Case POLICY_DURATION
                    Duration = node.InnerText
                Case CUSTOM_ACTION
                    CustomAction = node.InnerText
                Case POLICY_DATES
                    Dates = node.InnerText
                Case MONTHLY_OCCURRENCE
                    MonthlyOccurrence = node.InnerText
                Case LAST_DAY
                    LastDay = node.InnerText
                Case POLICY_OCCURRENCE
                    Occurrence = node.InnerText
                Case CUSTOM_DAYS
                    CustomDays = node.InnerText
                Case POLICY_OPTIONS
                    Options = node.InnerText
                Case IGNORE_TIME
                    IgnoreTime = node.InnerText
                Case REBOOT_ALERT
                    RebootAlert = node.InnerText
                Case REBOOT_TICKET_CATEGORY
                    RebootTicketCategory = node.InnerText
                Case REBOOT_REPORT_CATEGORY
                    RebootReportCategory = node.InnerText
                Case SERVER_ALERT_MESSAGE
                    ServerAlertMessage = node.InnerText
                Case PROMPT_INTERVAL
                    PromptInterval = node.InnerText
                Case REBOOT_DEADLINE
                    RebootDeadline = node.InnerText
                Case WORKSTATION_SUPPRESSED_OPTIONS
                    WorkstationSuppressedOptions = node.InnerText
                Case REBOOT_MESSAGE
                    RebootMessage = node.InnerText
                Case DEADLINE_MESSAGE
                    DeadlineMessage = node.InnerText
                Case BEFORE_SCRIPT
                    BeforeScript = node.InnerText
                Case AFTER_SCRIPT
                    AfterScript = node.InnerText
            End Select

            node = node.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Casts obj to RebootPolicy and compares all 26 serialized fields one by one, returning False
    ''' at the first difference. Any exception becomes False: an object of another type fails the
    ''' cast, Nothing gives a null compareWith, and a string property set to Nothing on this
    ''' instance fails its .Equals call. String fields use String.Equals, so that part of the
    ''' comparison is ordinal and case-sensitive. DaysAfter and the next-window times are not
    ''' compared.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Try
            Dim compareWith As RebootPolicy = CType(obj, RebootPolicy)
            If (Day <> compareWith.Day) Then Return False
            If (StartTime <> compareWith.StartTime) Then Return False
            If (Duration <> compareWith.Duration) Then Return False
            If (CustomAction <> compareWith.CustomAction) Then Return False
            If (Dates <> compareWith.Dates) Then Return False
            If (MonthlyOccurrence <> compareWith.MonthlyOccurrence) Then Return False
            If (LastDay <> compareWith.LastDay) Then Return False
            If (Occurrence <> compareWith.Occurrence) Then Return False
            If (CustomDays <> compareWith.CustomDays) Then Return False
            If (Not AfterScript.Equals(compareWith.AfterScript)) Then Return False
            If (Not BeforeScript.Equals(compareWith.BeforeScript)) Then Return False
            If (Not DeadlineMessage.Equals(compareWith.DeadlineMessage)) Then Return False
            If (DeadlinePromptDuration <> compareWith.DeadlinePromptDuration) Then Return False
            If (ExtendReboot <> compareWith.ExtendReboot) Then Return False
            If (IgnoreTime <> compareWith.IgnoreTime) Then Return False
            If (Options <> compareWith.Options) Then Return False
            If (PromptInterval <> compareWith.PromptInterval) Then Return False
            If (RebootAction <> compareWith.RebootAction) Then Return False
            If (RebootAlert <> compareWith.RebootAlert) Then Return False
            If (RebootDeadline <> compareWith.RebootDeadline) Then Return False
            If (Not RebootMessage.Equals(compareWith.RebootMessage)) Then Return False
            If (RebootMode <> compareWith.RebootMode) Then Return False
            If (RebootReportCategory <> compareWith.RebootReportCategory) Then Return False
            If (RebootTicketCategory <> compareWith.RebootTicketCategory) Then Return False
            If (Not ServerAlertMessage.Equals(compareWith.ServerAlertMessage)) Then Return False
            If (WorkstationSuppressedOptions <> compareWith.WorkstationSuppressedOptions) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
