''' <summary>
''' Notification codes (0 for none, 8000 and 8001 otherwise) and constant message texts for a manual
''' logic exit and an invalid operation.
''' </summary>
Public Module EvvaLinNotifications

    Public Enum EvvaLinNotificationsCodes
        OBS_NONE = 0
        LogicExit = 8000
        InvalidOperation = 8001
    End Enum

    Public Class EvvaLinNotificationData
        Public Const ManualLogicExit As String = "The code's logic path has manually been exited."
        Public Const InvalidOperation As String = "Invalid Operation."
    End Class

End Module
