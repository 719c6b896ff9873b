Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors.Filtering

Namespace EvvaLinXpress.Control
    ''' <summary>
    ''' These are the members a custom filter-control node exposes: its DevExpress ClauseType, extra
    ''' CriteriaOperator operands, focus info, editable elements and a collection-item check.
    ''' </summary>
    Public Interface ICustomNode
        Property Operation As ClauseType
        ReadOnly Property AdditionalOperands As IList(Of CriteriaOperator)
        Sub NodeChanged(action As DevExpress.XtraEditors.FilterChangedAction, node As DevExpress.XtraEditors.Filtering.Node)
        Property FocusInfo As FilterControlFocusInfo
        Sub BaseChangeElement(element As NodeEditableElement, value As Object)
        Function AddEditableElement(operation As ElementType, text As String) As NodeEditableElement
        Sub BuildValueElements()
        ReadOnly Property CanAddCollectionItem As Boolean
    End Interface
End Namespace
