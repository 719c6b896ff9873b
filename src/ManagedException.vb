Option Explicit On

''' <summary>
''' Exception for the managed objects library that carries a support code and support data next
''' to the message, so both can be reported to the service desk.
''' </summary>
Public Class ManagedException
    Inherits Exception
    Public Property SupportCode As EvvaLinNotifications.EvvaLinNotificationsCodes
    Public Property SupportData As String
    ''' <summary>
    ''' This is a generic exception for the managed objects library.
    ''' </summary>
    ''' <remarks>
    ''' This has no set message
    ''' </remarks>
    Public Sub New()
        ' Even without a message, the code is OBS_NONE and the support data is fixed text, so
        ' SupportData is never Nothing after this constructor.
        SupportCode = EvvaLinNotifications.EvvaLinNotificationsCodes.OBS_NONE
        SupportData = "The code's logic path has manually been exited."
    End Sub

    ''' <summary>
    ''' Generic constructor for the exception.
    ''' </summary>
    ''' <param name="argMessage">Message for the exception.</param>
    Public Sub New(argMessage As String)
        MyBase.New(argMessage)
        SupportCode = EvvaLinNotifications.EvvaLinNotificationsCodes.OBS_NONE
        ' Every constructor that takes no support data sets it to an empty string rather than
        ' leaving it as Nothing.
        SupportData = ""
    End Sub

    ''' <summary>
    ''' Generic constructor for the exception.
    ''' </summary>
    ''' <param name="argMessage">Message for the exception.</param>
    ''' <param name="argSupportCode">Support code for the exception.</param>
    Public Sub New(argMessage As String, argSupportCode As EvvaLinNotifications.EvvaLinNotificationsCodes)
        MyBase.New(argMessage)
        SupportCode = argSupportCode
        SupportData = ""
    End Sub

    ''' <summary>
    ''' Generic constructor for the exception.
    ''' </summary>
    ''' <param name="argMessage">Message for the exception.</param>
    ''' <param name="argSupportData">This is for addition information that might be reported to the service desk.</param>
    Public Sub New(argMessage As String, argSupportData As String)
        MyBase.New(argMessage)
        SupportCode = EvvaLinNotifications.EvvaLinNotificationsCodes.OBS_NONE
        SupportData = argSupportData
    End Sub

    ''' <summary>
    ''' Generic constructor for the exception.
    ''' </summary>
    ''' <param name="argMessage">Message for the exception.</param>
    ''' <param name="argSupportCode">Support code for the exception.</param>
    ''' <param name="argSupportData">This is for addition information that might be reported to the service desk.</param>
    Public Sub New(argMessage As String, argSupportCode As EvvaLinNotifications.EvvaLinNotificationsCodes, argSupportData As String)
        MyBase.New(argMessage)
        SupportCode = argSupportCode
        SupportData = argSupportData
    End Sub

End Class
