' Reads the roledefinitions table through an IManagedSqlRepository into lists of key/value pairs:
' one keyed by detection GUID and one by definition id.
Imports Interfaces
Public Class ManagedSqlRoleDefinitionRepository
    Implements IManagedRoleDefinitionRepository
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext
    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argSqlRepository
        _context = context

    End Sub
    ''' <summary>
    ''' Each pair has RoleDetectionGuid as key and RoleName as value, in name order. With no rows
    ''' the list is empty, and duplicate GUIDs stay as separate pairs because the result is a list.
    ''' </summary>
    Public Function GetOptionListByGuid() As IList(Of KeyValuePair(Of String, String)) Implements IManagedRoleDefinitionRepository.GetOptionListByGuid
        Dim q As String = "SELECT RoleName,RoleDetectionGuid FROM(roledefinitions)ORDER BY RoleName"
        Dim output As New List(Of KeyValuePair(Of String, String))
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(q)
            If SqlHelper.IsDataSetPopulated(ds) Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim kvp As New KeyValuePair(Of String, String)(row("RoleDetectionGuid").ToString, row("RoleName").ToString)
                    output.Add(kvp)
                Next
            End If
        End Using
        Return output
    End Function
    ''' <summary>
    ''' Same shape as GetOptionListByGuid, with RoleDefinitionId turned into text as the key.
    ''' </summary>
    Public Function GetOptionListById() As IList(Of KeyValuePair(Of String, String)) Implements IManagedRoleDefinitionRepository.GetOptionListById
        Dim q As String = "SELECT RoleName,RoleDefinitionId FROM(roledefinitions)ORDER BY RoleName"
        Dim output As New List(Of KeyValuePair(Of String, String))
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(q)
            If SqlHelper.IsDataSetPopulated(ds) Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim kvp As New KeyValuePair(Of String, String)(row("RoleDefinitionId").ToString, row("RoleName").ToString)
                    output.Add(kvp)
                Next
            End If
        End Using
        Return output
    End Function
End Class
