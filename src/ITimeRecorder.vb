' Declares a ticket-bound time recorder that holds time records and converts itself to and from a
' string through PipeSerialize and PipeDeserialize.
Imports System.Collections.Generic

Public Interface ITimeRecorder
    Property TicketID As String

    Property TicketCloseOn As Integer
    Property Subject As String

    Property Category As String
    Property Requestor As String

    Property TimeRecords As IList(Of ITimeRecord)
    Function PipeSerialize() As String
    Sub PipeDeserialize(inputString As String)
End Interface
