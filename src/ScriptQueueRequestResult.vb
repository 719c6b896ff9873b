''' <summary>
''' Carries the outcome of a queued script request as a status value plus a loosely typed payload.
''' The shared factories pair each status with its payload, either a message string or a Boolean.
''' Callers must check QueueResult and then cast ResultObject to the type that the chosen factory
''' stored.
''' </summary>
Public Class ScriptQueueRequestResult
    Public Sub New()

    End Sub

    Public Enum QueueResults
        Succeeded
        Failed
        IssuedCommand
        IssuedDatabaseQuery
    End Enum

    Private _QueueResult As QueueResults

    Public Property QueueResult() As QueueResults
        Get
            Return _QueueResult
        End Get
        Set(ByVal value As QueueResults)
            _QueueResult = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a String when built by CreateSucceededResult or CreateFailedResult, and a Boolean when
    ''' built by the Boolean factories. Nothing here constrains the type.
    ''' </summary>
    Private _ResultObject As Object

    Public Property ResultObject() As Object
        Get
            Return _ResultObject
        End Get
        Set(ByVal value As Object)
            _ResultObject = value
        End Set
    End Property

    ''' <summary>
    ''' With no argument, ResultObject becomes an empty string rather than Nothing.
    ''' </summary>
    Public Shared Function CreateSucceededResult(Optional ByVal message As String = "") As ScriptQueueRequestResult
        Return New ScriptQueueRequestResult() With {
            .QueueResult = QueueResults.Succeeded,
            .ResultObject = message
        }
    End Function

    Public Shared Function CreateFailedResult(Optional ByVal message As String = "") As ScriptQueueRequestResult
        Return New ScriptQueueRequestResult() With {
            .QueueResult = QueueResults.Failed,
            .ResultObject = message
        }
    End Function

    Public Shared Function CreateSucceededBoolean() As ScriptQueueRequestResult
        Return New ScriptQueueRequestResult() With {
            .QueueResult = QueueResults.Succeeded,
            .ResultObject = True
        }
    End Function

    ''' <summary>
    ''' ResultObject is always False here, whatever message is passed.
    ''' </summary>
    Public Shared Function CreateFailedBoolean(Optional ByVal message As String = "") As ScriptQueueRequestResult
        Return New ScriptQueueRequestResult() With {
            .QueueResult = QueueResults.Failed,
            .ResultObject = False
        }
    End Function
End Class
