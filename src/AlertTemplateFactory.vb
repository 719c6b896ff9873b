' Loads alert templates from the alerttemplate table and serves them by alert action ID, through a
' cache shared by every factory instance. AlertTemplateFactory builds an AlertTemplateRepo from
' the connection factory and settings. GetAlertTemplateByID asks the repo for the whole table only
' when the cache is empty or a refresh is requested. The repo turns each usable row into an
' AlertTemplate and returns a read-only dictionary, or Nothing after a database access error, in
' which case the factory keeps the cache it already had.
Imports System.Collections.ObjectModel

''' <summary>
''' Fields are written only in the constructor and exposed only through read-only properties, so a
''' template does not change after it is built.
''' </summary>
Public Class AlertTemplate
    Implements IAlertTemplate

    Private _alertActionID As Int32
    Private _comment As String
    Private _guid As Guid
    Private _name As String

    Sub New(alertActionId As Integer, name As String, comment As String, guid As Guid)
        _alertActionID = alertActionId
        _name = name
        _comment = comment
        _guid = guid
    End Sub
    Public ReadOnly Property AlertActionID As Integer Implements IAlertTemplate.AlertActionID
        Get
            Return _alertActionID
        End Get
    End Property

    Public ReadOnly Property Comment As String Implements IAlertTemplate.Comment
        Get
            Return _comment
        End Get
    End Property

    Public ReadOnly Property Guid As Guid Implements IAlertTemplate.Guid
        Get
            Return _guid
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IAlertTemplate.Name
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Displays as its Name; a template built by the repo has an empty name, not Nothing, when the
    ''' column is null.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class


Public Class AlertTemplateFactory
    Implements IAlertTemplateFactory

    Private _logger As EvvaLin.Interfaces.ILogger
    Private _repo As IAlertTemplateRepo

    ''' <summary>
    ''' Shared, so one loaded dictionary serves every factory instance in the process; it stays
    ''' Nothing until the first successful load and is replaced only by a non-Nothing result.
    ''' </summary>
    Private Shared _cache As IReadOnlyDictionary(Of Int32, IAlertTemplate)

    Public Sub New(connectionFactory As IEvvaLinConnectionFactory, connectionSettings As IEvvaLinConnectionSettings, logger As EvvaLin.Interfaces.ILogger)
        If connectionFactory Is Nothing Then Throw New ArgumentNullException("connectionFactory", "connection factory can't be null")
        If connectionSettings Is Nothing Then Throw New ArgumentNullException("connectionSettings", "connection setting can't be null")
        If logger Is Nothing Then Throw New ArgumentNullException("logger", "logger can't be null")

        ' All database access goes through this repo, which repeats the same null checks on its
        ' three arguments.
        _repo = New AlertTemplateRepo(connectionFactory, connectionSettings, logger)
    End Sub
    ''' <summary>
    ''' Loads on first use or when refreshCache is True, then looks up the ID; returns Nothing when
    ''' nothing has ever loaded or the ID is absent. Example: the cache holds IDs 1 and 2,
    ''' refreshCache is True and the database call fails; loaded is Nothing, so the old cache is
    ''' used and ID 2 still returns its template.
    ''' </summary>
    Public Function [GetAlertTemplateByID](AlertActionID As Integer, Optional refreshCache As Boolean = False) As IAlertTemplate Implements IAlertTemplateFactory.GetAlertTemplateByID

        ' Local copy, so the lookup below uses one dictionary even if another caller replaces the
        ' shared cache in the meantime.
        Dim templates = _cache

        If templates Is Nothing OrElse refreshCache Then
            Dim loaded = _repo.GetAlertTemplates()
            ' A failed load gives Nothing, and skipping the assignment keeps the previous cache
            ' instead of wiping it; an empty dictionary does replace the cache.
            If loaded IsNot Nothing Then
                templates = loaded
                _cache = loaded
            End If
        End If

        If templates Is Nothing Then
            Return Nothing
        End If

        ' Checked first so that a missing ID returns Nothing instead of a KeyNotFoundException
        ' from Item.
        If templates.ContainsKey(AlertActionID) = False Then
            Return Nothing
        End If

        Return templates.Item(AlertActionID)
    End Function

#Region "Log Exception"
    Private Sub LogException(ex As Exception, message As String)
        If _logger Is Nothing Then Exit Sub
        Dim sb As New Text.StringBuilder

        sb.AppendLine(message)
        sb.AppendLine(ex.Message)

        Dim inner As Exception = ex.InnerException
        While inner IsNot Nothing
            sb.AppendLine(inner.Message)
            inner = inner.InnerException
        End While
        sb.AppendLine(ex.StackTrace.ToString)
        _logger.Error(sb.ToString)
    End Sub
#End Region

End Class

Friend Class AlertTemplateRepo
    Implements IAlertTemplateRepo

    Private _connectionFactory As IEvvaLinConnectionFactory
    Private _connectionSettings As IEvvaLinConnectionSettings
    Private _logger As EvvaLin.Interfaces.ILogger

    Sub New(connectionFactory As IEvvaLinConnectionFactory, connectionSettings As IEvvaLinConnectionSettings, logger As EvvaLin.Interfaces.ILogger)
        If connectionFactory Is Nothing Then Throw New ArgumentNullException("connectionFactory", "connection factory can't be null")
        If connectionSettings Is Nothing Then Throw New ArgumentNullException("connectionSettings", "connection setting can't be null")
        If logger Is Nothing Then Throw New ArgumentNullException("logger", "logger can't be null")

        _connectionFactory = connectionFactory
        _connectionSettings = connectionSettings
        _logger = logger
    End Sub

    ''' <summary>
    ''' Returns Nothing after a database error, so that the caller does not keep an empty result.
    ''' An empty result gives an empty read-only dictionary. Only DatabaseAccessException is
    ''' caught; any other exception propagates.
    ''' </summary>
    Public Function GetAlertTemplates() As IReadOnlyDictionary(Of Integer, IAlertTemplate) Implements IAlertTemplateRepo.GetAlertTemplates
        Dim templates As IDictionary(Of Int32, IAlertTemplate) = New Dictionary(Of Int32, IAlertTemplate)
        ' Each column that the mapping below looks up by name must appear in this select list.
        Dim query As String = "SELECT AlertActionID, Name, Comment, Guid FROM alerttemplate;"
        Try

            Using conn As IEvvaLinConnection = _connectionFactory.CreateConnection(_connectionSettings)
                Using resultSet As DataSet = conn.ExecuteQuery(CreateParameterizedQuery(query))
                    ' A missing result set or table counts as no rows and gives an empty
                    ' dictionary, not Nothing, so the factory caches it.
                    If resultSet Is Nothing OrElse resultSet.Tables.Count = 0 Then
                        Return New ReadOnlyDictionary(Of Int32, IAlertTemplate)(templates)
                    End If

                    Dim resultTable As DataTable = resultSet.Tables(0)
                    ' Ordinals are looked up by column name once, so the select order may change.
                    ' A missing column makes Columns return Nothing, and the Ordinal access then
                    ' throws an exception that is not caught here.
                    Dim idIndex As Int32 = resultTable.Columns("AlertActionID").Ordinal
                    Dim nameIndex As Int32 = resultTable.Columns("Name").Ordinal
                    Dim commentIndex As Int32 = resultTable.Columns("Comment").Ordinal
                    Dim guidIndex As Int32 = resultTable.Columns("Guid").Ordinal

                    For Each dataRow As DataRow In resultTable.Rows
                        Dim intId As Int32
                        Dim parsedGuid As Guid
                        ' Rows whose ID is not an integer or whose Guid text does not parse are
                        ' skipped without logging. A null ID or Guid reads as an empty string and
                        ' fails too; for example, ID "7" with Guid text "abc" is dropped.
                        If Int32.TryParse(dataRow(idIndex).ToString, intId) AndAlso Guid.TryParse(dataRow(guidIndex).ToString, parsedGuid) Then
                            ' Indexer assignment, so a repeated ID keeps the last row instead of
                            ' throwing as Add would; a null name or comment becomes an empty
                            ' string through DBNull.ToString.
                            templates(intId) = New AlertTemplate(intId, dataRow(nameIndex).ToString, dataRow(commentIndex).ToString, parsedGuid)
                        End If
                    Next
                End Using
            End Using
        Catch sqle As EvvaLin.Interfaces.DatabaseAccessException
            LogException(sqle, "Error retrieving alert templates")
            ' Nothing, unlike an empty dictionary, is what tells the factory to keep its old
            ' cache.
            Return Nothing
        End Try

        ' Wrapped as read-only so that callers holding the cached dictionary cannot add or remove
        ' templates through it.
        Return New ReadOnlyDictionary(Of Int32, IAlertTemplate)(templates)
    End Function

    ''' <summary>
    ''' Always gives the connection a non-Nothing parameter list, which is empty when no parameters
    ''' are passed.
    ''' </summary>
    Private Function CreateParameterizedQuery(query As String, Optional parameters As IList(Of EvvaLin.Interfaces.IQueryParameter) = Nothing) As EvvaLin.Interfaces.ParameterizedQuery
        Dim theParams As IList(Of EvvaLin.Interfaces.IQueryParameter) = New List(Of EvvaLin.Interfaces.IQueryParameter)
        If parameters IsNot Nothing Then
            theParams = parameters
        End If

        Return New EvvaLin.Interfaces.ParameterizedQuery With {
            .Query = query,
            .Parameters = theParams
        }
    End Function
#Region "Log Exception"
    ''' <summary>
    ''' Builds one log entry from the caller's message, the exception message, each inner exception
    ''' message down the chain, and then the stack trace.
    ''' </summary>
    Private Sub LogException(ex As Exception, message As String)
        If _logger Is Nothing Then Exit Sub
        Dim sb As New Text.StringBuilder

        sb.AppendLine(message)
        sb.AppendLine(ex.Message)

        Dim inner As Exception = ex.InnerException
        While inner IsNot Nothing
            sb.AppendLine(inner.Message)
            inner = inner.InnerException
        End While
        sb.AppendLine(ex.StackTrace.ToString)
        _logger.Error(sb.ToString)
    End Sub
#End Region
End Class
