' Wraps a custom clause code and its first operand as a criteria node, so criteria holding codes
' outside ClauseType can still be turned into a filter tree or a string.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers

Namespace EvvaLinXpress.Control
    Public Class CustomCriteriaOperator
        Inherits CriteriaOperator

        Private firstOperand As CriteriaOperator
        Private clauseTypeValue As Integer

        Public Sub New(ByVal firstOperand As CriteriaOperator, ByVal clauseType As Integer)
            Me.firstOperand = firstOperand
            Me.clauseTypeValue = clauseType
        End Sub

        ''' <summary>
        ''' Only an exact CriteriaToTreeProcessor, not a subclass, gets a tree, and it is built from
        ''' the first operand alone, so the clause code is dropped. Every other visitor gets
        ''' "code(operand)" with single quotes stripped, e.g. code 35 with operand text 'Name' gives
        ''' 35(Name).
        ''' </summary>
        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            If visitor.GetType() Is GetType(CriteriaToTreeProcessor) Then
                Return CriteriaToTreeProcessor.GetTree(New DevExpress.XtraEditors.Filtering.FilterControlNodesFactory(New DevExpress.XtraEditors.Filtering.WinFilterTreeNodeModel(New DevExpress.XtraEditors.FilterControl)), Me.firstOperand, Nothing)
            Else
                Return New CriteriaToStringVisitResult(String.Format("{1}({0})", Me.firstOperand.LegacyToString.Replace("'", ""), Me.clauseTypeValue))
            End If
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return Nothing
        End Function

        Public Function ToBasicStyleString(ByVal criteria As CriteriaOperator) As String
            Return CustomCriteriaToBasicStyleParameterlessProcessor.ToString(criteria)
        End Function
    End Class

End Namespace
