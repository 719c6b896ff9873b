' Host name, suffix and search-server order; the order is a concrete List(Of String).
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Interface IManagedComputerInventoryDns
    Inherits IManagedObject
    Property Hostname As String
    Property Suffix As String
    Property SearchServerOrder As List(Of String)
End Interface
