''' <summary>
''' Represents a ticket with a list of time entries and converts it to and from one pipe-delimited
''' string. ScriptTimeRecord holds one entry's four text fields, and ScriptTimeRecorder holds the
''' ticket header plus the list. PipeSerialize writes version tag "1", the header, then each
''' record's fields in list order. PipeDeserialize reads that layout back, clearing the list first,
''' so a round trip rebuilds the records in the same order as long as each encoded field contains no
''' "|".
''' </summary>
Public Class ScriptTimeRecord
    Implements ITimeRecord
    Private _Description As String
    Public Property Description() As String Implements ITimeRecord.Description
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property


    ''' <summary>
    ''' Kept as text and never converted to a number by the serializer, so any string round-trips.
    ''' </summary>
    Private _Minutes As String
    Public Property Minutes() As String Implements ITimeRecord.Minutes
        Get
            Return _Minutes
        End Get
        Set(ByVal value As String)
            _Minutes = value
        End Set
    End Property


    Private _Category As String
    Public Property Category() As String Implements ITimeRecord.Category
        Get
            Return _Category
        End Get
        Set(ByVal value As String)
            _Category = value
        End Set
    End Property


    Private _Owner As String
    Public Property Owner() As String Implements ITimeRecord.Owner
        Get
            Return _Owner
        End Get
        Set(ByVal value As String)
            _Owner = value
        End Set
    End Property

    Public Sub New(ByVal d As String, ByVal m As String, ByVal c As String, ByVal o As String)
        Description = d
        Minutes = m
        Category = c
        Owner = o
    End Sub

    Public Sub New()

    End Sub
End Class



Public Class ScriptTimeRecorder
    Implements ITimeRecorder

    Private _TicketID As String
    Public Property TicketID() As String Implements ITimeRecorder.TicketID
        Get
            Return _TicketID
        End Get
        Set(ByVal value As String)
            _TicketID = value
        End Set
    End Property

    ''' <summary>
    ''' The only header field that is not encoded. It is written as a plain number and read back
    ''' with CInt, so its text must be numeric on read.
    ''' </summary>
    Private _TicketCloseOn As Integer
    Public Property TicketCloseOn() As Integer Implements ITimeRecorder.TicketCloseOn
        Get
            Return _TicketCloseOn
        End Get
        Set(ByVal value As Integer)
            _TicketCloseOn = value
        End Set
    End Property
    

    Private _Subject As String
    Public Property Subject() As String Implements ITimeRecorder.Subject
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property


    Private _Category As String
    Public Property Category() As String Implements ITimeRecorder.Category
        Get
            Return _Category
        End Get
        Set(ByVal value As String)
            _Category = value
        End Set
    End Property


    Private _Requestor As String
    Public Property Requestor() As String Implements ITimeRecorder.Requestor
        Get
            Return _Requestor
        End Get
        Set(ByVal value As String)
            _Requestor = value
        End Set
    End Property

    ''' <summary>
    ''' Declared as IList(Of ITimeRecord), but PipeSerialize treats each item as a ScriptTimeRecord.
    ''' Any other ITimeRecord implementation in the list raises InvalidCastException when
    ''' serializing.
    ''' </summary>
    Private _TimeRecords As IList(Of ITimeRecord)
    Public Property TimeRecords() As IList(Of ITimeRecord) Implements ITimeRecorder.TimeRecords
        Get
            Return _TimeRecords
        End Get
        Set(ByVal value As IList(Of ITimeRecord))
            _TimeRecords = value
        End Set
    End Property

    ''' <summary>
    ''' Both constructors start TimeRecords as an empty list.
    ''' </summary>
    Public Sub New(ByVal T As String, ByVal o As Integer, ByVal s As String, ByVal c As String, ByVal r As String)
        TicketID = T
        TicketCloseOn = o
        Subject = s
        Category = c
        Requestor = r
        TimeRecords = New List(Of ITimeRecord)()
    End Sub

    Public Sub New()
        TimeRecords = New List(Of ITimeRecord)()
    End Sub

    ''' <summary>
    ''' Layout is version "1", five header fields, then four fields per record, all joined by "|".
    ''' Example for one record before encoding: "1|T5|2|Subj|Cat|Req|Fix|15|Work|Owner". Text fields
    ''' pass through EvvaLinStringEncode, while TicketCloseOn is written as a plain number.
    ''' </summary>
    Public Function PipeSerialize() As String Implements ITimeRecorder.PipeSerialize
        Dim resultString As New System.Text.StringBuilder()

        resultString.Append(String.Format("1|{0}|{1}|{2}|{3}|{4}",
                StringUtilities.EvvaLinStringEncode(TicketID), TicketCloseOn, StringUtilities.EvvaLinStringEncode(Subject),
                StringUtilities.EvvaLinStringEncode(Category), StringUtilities.EvvaLinStringEncode(Requestor)))

        ' The For Each variable type forces a cast of every item to ScriptTimeRecord.
        For Each tr As ScriptTimeRecord In TimeRecords
            resultString.Append("|")
            resultString.Append(StringUtilities.EvvaLinStringEncode(tr.Description))
            resultString.Append("|")
            resultString.Append(StringUtilities.EvvaLinStringEncode(tr.Minutes))
            resultString.Append("|")
            resultString.Append(StringUtilities.EvvaLinStringEncode(tr.Category))
            resultString.Append("|")
            resultString.Append(StringUtilities.EvvaLinStringEncode(tr.Owner))
        Next

        Return resultString.ToString()
    End Function

    Public Sub PipeDeserialize(ByVal inputString As String) Implements ITimeRecorder.PipeDeserialize
        ' A raw "|" inside any field would shift every following field, so all fields must arrive
        ' in encoded form.
        Dim s As String() = inputString.Split("|"c)

        ' Clearing happens before the version check. An unknown version, or fewer than six fields,
        ' therefore leaves an empty list with the header properties unchanged.
        TimeRecords.Clear()
        Dim i As Integer
        Select Case s(0)
            Case "1" ' version
                If s.Length >= 6 Then
                    TicketID = StringUtilities.EvvaLinStringDecode(s(1))
                    ' CInt throws on non-numeric text, and nothing here catches it. By then
                    ' TicketID has already been overwritten.
                    TicketCloseOn = CInt(s(2))
                    Subject = StringUtilities.EvvaLinStringDecode(s(3))
                    Category = StringUtilities.EvvaLinStringDecode(s(4))
                    Requestor = StringUtilities.EvvaLinStringDecode(s(5))

                    ' Each pass reads one four-field record. With one record there are 10 fields,
                    ' so i runs from 6 to 6 and reads one record. With 6 fields the range is 6 to
                    ' 2, so no records are read. With 12 fields the range is 6 to 8, so the 2
                    ' trailing fields are ignored.
                    For i = 6 To s.Length - 4 Step 4
                        Dim tr As New ScriptTimeRecord()

                        tr.Description = StringUtilities.EvvaLinStringDecode(s(i))
                        tr.Minutes = StringUtilities.EvvaLinStringDecode(s(i + 1))
                        tr.Category = StringUtilities.EvvaLinStringDecode(s(i + 2))
                        tr.Owner = StringUtilities.EvvaLinStringDecode(s(i + 3))
                        TimeRecords.Add(tr)
                    Next
                End If
        End Select
    End Sub
End Class
