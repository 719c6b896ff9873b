' Creates IEvvaLinConnection instances from a connection string, from a server with web
' credentials, or from an IEvvaLinConnectionSettings object.
Imports System

Public Interface IEvvaLinConnectionFactory
    Function CreateDirectConnection(connectionString As String) As IEvvaLinConnection
    Function CreateWebConnection(server As String, webUsername As String, webPassword As String) As IEvvaLinConnection
    Function CreateConnection(connectionInformation As IEvvaLinConnectionSettings) As IEvvaLinConnection
End Interface
