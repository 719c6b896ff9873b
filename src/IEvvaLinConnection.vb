' Contract for a disposable connection that runs SQL, given as an IParameterizedQuery or as plain
' text, and returns nothing, a single String or a DataSet. Each async member accepts only an
' IParameterizedQuery.
Imports System

Imports System.Collections.Generic
Imports EvvaLin.Interfaces
Imports System.Threading.Tasks
Imports System.Data

Public Interface IEvvaLinConnection
    Inherits IDisposable
    Property ServerName As String
    ReadOnly Property SSLAvailable As Boolean
    Function GetDatabases() As IEnumerable(Of String)

    Function ExecuteNonQueryAsync(query As IParameterizedQuery) As Task

    Sub ExecuteNonQuery(query As IParameterizedQuery)
    Sub ExecuteNonQuery(sql As String)
    ''' <summary>
    ''' Sends a single binary value under parameterName along with the raw SQL.
    ''' </summary>
    Sub ExecuteNonQuery(sql As String, parameterName As String, data As Byte())

    Function ExecuteScalarQueryAsync(query As IParameterizedQuery) As Task(Of String)

    Function ExecuteScalarQuery(query As IParameterizedQuery) As String
    Function ExecuteScalarQuery(sql As String) As String

    Function ExecuteQueryAsync(query As IParameterizedQuery) As Task(Of DataSet)

    Function ExecuteQuery(query As IParameterizedQuery) As DataSet
    Function ExecuteQuery(sql As String) As DataSet
End Interface
