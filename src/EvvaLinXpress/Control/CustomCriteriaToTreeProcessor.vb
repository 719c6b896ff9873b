' Converts DevExpress criteria expressions into filter-editor node trees, extending the library
' converter so that custom group types, custom function clauses and negations become this
' program's CustomGroupNode and CustomClauseNode objects. GetTree builds a processor and calls
' Process, which hands each operator to Accept; Accept calls back into the visitor method for that
' operator kind, and those methods recurse through Process for their operands. Custom nodes need
' the factory's nonpublic Model, and some clause kinds go to nonpublic base helpers, so both are
' reached by reflection. Expressions that cannot be mapped are handed to Skip.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors.Filtering
Imports System.Reflection

Namespace EvvaLinXpress.Control

''' <summary>
''' Re-implements ICriteriaVisitor so that interface calls to Visit for group, function and unary
''' operators land in the private methods below, while other operator kinds keep the base class's
''' handling.
''' </summary>
Public Class CustomCriteriaToTreeProcessor : Inherits CriteriaToTreeProcessor
    Implements ICriteriaVisitor

    Public Sub New(ByVal nodesFactory As INodesFactory, ByVal skippedHolder As IList(Of CriteriaOperator))
        ' The factory passed here is the Factory that the visitors later read Model from and
        ' create standard group nodes with.
        MyBase.New(nodesFactory, skippedHolder)
    End Sub

#Region "Visitor"
    Private Function Visit(ByVal theOperator As GroupOperator) As Object Implements ICriteriaVisitor.Visit
        Dim VisitGroupOperatorMethodInfo = GetType(ICriteriaVisitor).GetMethod("Visit", _
                                                                        BindingFlags.Public Or BindingFlags.Instance, Nothing, _
                                                                        New Type() {GetType(GroupOperator)}, Nothing)
        Dim operatorType As Integer = CInt(theOperator.OperatorType)

        ' The custom-type check runs before the And/Or cases, so any value it accepts becomes a
        ' CustomGroupNode, even a standard one if the helper accepts it.
        If GroupTypeEnumHelper.IsValidType(operatorType) Then
            ' The factory must have a nonpublic instance property named Model; TryCast gives
            ' Nothing when its value is not a WinFilterTreeNodeModel.
            Dim modelProperty = Factory.GetType().GetProperty("Model", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim model As WinFilterTreeNodeModel = TryCast(modelProperty.GetValue(Factory, Nothing), WinFilterTreeNodeModel)
            Dim newNode = New CustomGroupNode(model)
            newNode.NodeType = theOperator.OperatorType
            ' Operands are converted in order and any that yield no node are dropped; each child
            ' gets its parent link before it joins SubNodes.
            For Each criteriaOperator As CriteriaOperator In theOperator.Operands
                Dim operand As INode = Process(criteriaOperator)
                If operand IsNot Nothing Then
                    operand.SetParentNode(newNode)
                    newNode.SubNodes.Add(operand)
                End If
            Next criteriaOperator
            Return newNode
        End If

        Select Case operatorType

            Case GroupOperatorType.And, GroupOperatorType.Or
                ' Standard groups are built by the factory from the converted children rather than
                ' constructed here, so they get the library's own node type.
                Dim nodeType As GroupType = If(theOperator.OperatorType = GroupOperatorType.And, GroupType.And, GroupType.Or)
                Dim nodes = New List(Of INode)()
                For Each criteriaOperator As CriteriaOperator In theOperator.Operands
                    Dim operand As INode = Process(criteriaOperator)
                    If operand IsNot Nothing Then
                        nodes.Add(operand)
                    End If
                Next criteriaOperator
                Return Factory.Create(nodeType, nodes)

            Case Else
                ' Reached only by numeric values that are neither accepted custom types nor And or
                ' Or.
                Throw New UnknownObjectException("Unknown Group Type {0}.", theOperator.OperatorType)

        End Select
    End Function

    Private Function Visit(ByVal theOperator As FunctionOperator) As Object Implements ICriteriaVisitor.Visit
        Dim methods = GetType(ICriteriaVisitor).GetMethods()

        Dim VisitGroupOperatorMethodInfo = GetType(ICriteriaVisitor).GetMethod("Visit", _
                                                                        BindingFlags.Public Or BindingFlags.Instance, Nothing, _
                                                                        New Type() {GetType(FunctionOperator)}, Nothing)
        ' A custom function carries the clause name as operand 0 and the property reference as
        ' operand 1; remaining operands feed AddAdditionalOperands.
        If theOperator.OperatorType = FunctionOperatorType.Custom Then
            Dim modelProperty = Factory.GetType().GetProperty("Model", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim model As WinFilterTreeNodeModel = TryCast(modelProperty.GetValue(Factory, Nothing), WinFilterTreeNodeModel)
            Dim node As New CustomClauseNode(model)
            ' The operand's text is trimmed of braces and single quotes, so text such as 'HasRole'
            ' or {HasRole} becomes HasRole; the helper's integer is then boxed as a ClauseType
            ' whether or not it names a member of that enum.
            node.Operation = DirectCast([Enum].ToObject(GetType(ClauseType), ClauseTypeEnumHelper.GetClauseTypeFromPropertyName(theOperator.Operands(0).ToString().Trim("{"c, "}"c, "'"c))), ClauseType)
            ' FirstOperand stays Nothing when operand 1 is not a property reference.
            node.FirstOperand = TryCast(theOperator.Operands(1), OperandProperty)
            AddAdditionalOperands(node, theOperator)

            Return node
        Else

            ' Both base helpers are nonpublic and are looked up by exact parameter types, so their
            ' signatures must match these type arrays.
            Dim createClauseNodeForUnaryClause = GetType(CriteriaToTreeProcessor).GetMethod("CreateNodeForUnaryClause", _
                                            BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, _
                                            New Type() {GetType(FunctionOperator), GetType(ClauseType)}, Nothing)
            Dim processStartsEndsContains = GetType(CriteriaToTreeProcessor).GetMethod("DoStartsEndsContains", _
                                            BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, _
                                            New Type() {GetType(FunctionOperator)}, Nothing)

            ' Invoke wraps errors from the helpers in its own exception; the catch turns any
            ' exception, whatever its source, into a skipped criterion instead of failing the
            ' whole tree.
            Try
                Select Case theOperator.OperatorType
                    ' Each Outlook-interval function maps one to one onto the date clause of
                    ' matching name and becomes a clause with no value operands.
                    Case FunctionOperatorType.IsOutlookIntervalBeyondThisYear
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsBeyondThisYear})
                    Case FunctionOperatorType.IsOutlookIntervalLaterThisYear
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsLaterThisYear})
                    Case FunctionOperatorType.IsOutlookIntervalLaterThisMonth
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsLaterThisMonth})
                    Case FunctionOperatorType.IsOutlookIntervalNextWeek
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsNextWeek})
                    Case FunctionOperatorType.IsOutlookIntervalLaterThisWeek
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsLaterThisWeek})
                    Case FunctionOperatorType.IsOutlookIntervalTomorrow
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsTomorrow})
                    Case FunctionOperatorType.IsOutlookIntervalToday
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsToday})
                    Case FunctionOperatorType.IsOutlookIntervalYesterday
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsYesterday})
                    Case FunctionOperatorType.IsOutlookIntervalEarlierThisWeek
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsEarlierThisWeek})
                    Case FunctionOperatorType.IsOutlookIntervalLastWeek
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsLastWeek})
                    Case FunctionOperatorType.IsOutlookIntervalEarlierThisMonth
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsEarlierThisMonth})
                    Case FunctionOperatorType.IsOutlookIntervalEarlierThisYear
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsEarlierThisYear})
                    Case FunctionOperatorType.IsOutlookIntervalPriorThisYear
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsPriorThisYear})
                    Case FunctionOperatorType.IsNullOrEmpty
                        Return createClauseNodeForUnaryClause.Invoke(Me, New Object() {theOperator, DevExpress.Data.Filtering.Helpers.ClauseType.IsNullOrEmpty})
                    ' String-match functions go to the base helper that builds their clause node.
                    Case FunctionOperatorType.StartsWith, FunctionOperatorType.EndsWith, FunctionOperatorType.Contains
                        Return processStartsEndsContains.Invoke(Me, New Object() {theOperator})
                    Case Else
                        Return Skip(theOperator)
                End Select
            Catch ex As Exception
                Return Skip(theOperator)
            End Try
        End If
    End Function

    Private Function Visit(ByVal theOperator As UnaryOperator) As Object Implements ICriteriaVisitor.Visit
        If theOperator.OperatorType = UnaryOperatorType.IsNull Then
            ' IsNull becomes a clause whose first operand is the tested operand, with an empty
            ' list of further operands.
            Return CreateClauseNode(theOperator, ClauseType.IsNull, theOperator.Operand, New CriteriaOperator() {})
        End If
        If theOperator.OperatorType = UnaryOperatorType.Not Then
            Dim operand As INode = Process(theOperator.Operand)
            ' Negating a standard group flips its type and rebuilds over the same children instead
            ' of nesting: Not (A And B) gives a NotAnd group over A and B, and Not over a NotAnd
            ' group gives a plain And group.
            If TypeOf (operand) Is GroupNode Then
                Dim operandGroup As IGroupNode = DirectCast(operand, IGroupNode)
                Dim nodeType As GroupType
                Select Case operandGroup.NodeType
                    Case GroupType.And
                        nodeType = GroupType.NotAnd
                    Case GroupType.Or
                        nodeType = GroupType.NotOr
                    Case GroupType.NotAnd
                        nodeType = GroupType.And
                    Case GroupType.NotOr
                        nodeType = GroupType.Or
                    Case Else
                        ' A custom group type has no negated form, so it is wrapped whole as the
                        ' single child of a NotAnd group.
                        If GroupTypeEnumHelper.IsValidType(CInt(operandGroup.NodeType)) Then
                            nodeType = GroupType.NotAnd
                            Return Factory.Create(nodeType, New List(Of INode) From {operand})
                        End If


                        Throw New UnknownObjectException("Error evaluting Unary operator operand; Invalid Group Type: {0}", operandGroup.NodeType)
                End Select
                ' Rebuilding through the factory keeps the original sub nodes, so the negated
                ' group replaces rather than contains the processed one.
                Return Factory.Create(nodeType, operandGroup.SubNodes)

            ElseIf TypeOf (operand) Is IClauseNode Then
                If theOperator.OperatorType <> UnaryOperatorType.Not Then
                    Throw New UnknownObjectException("Error evaluting Unary operator operand; Invalid operatortype {0}", theOperator.OperatorType)
                End If
                Dim modelProperty = Factory.GetType().GetProperty("Model", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim model As WinFilterTreeNodeModel = TryCast(modelProperty.GetValue(Factory, Nothing), WinFilterTreeNodeModel)
                ' A negated single clause becomes a NotAnd custom group with that clause as its
                ' only child, matching how negated groups appear.
                Dim newNode = New CustomGroupNode(model)
                newNode.NodeType = GroupType.NotAnd
                operand.SetParentNode(newNode)
                newNode.SubNodes.Add(operand)
                Return newNode
            End If
        End If
        ' Other unary kinds, and Not over a node that is neither a group nor a clause, go to Skip.
        Return Skip(theOperator)
    End Function

    ''' <summary>
    ''' Shadows rather than Overrides, so callers must call GetTree through this class; the base
    ''' GetTree would build a plain base processor.
    ''' </summary>
    Public Shared Shadows Function GetTree(ByVal nodesFactory As INodesFactory, ByVal op As CriteriaOperator, ByVal skippedCriteria As IList(Of CriteriaOperator)) As INode
        Dim p = New CustomCriteriaToTreeProcessor(nodesFactory, skippedCriteria)
        Return p.Process(op)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null criterion; otherwise Accept calls back into the ICriteriaVisitor
    ''' method for the operator's kind, which for groups, functions and unary operators is one of
    ''' this class's methods.
    ''' </summary>
    Public Shadows Function Process(ByVal op As CriteriaOperator) As INode
        If ReferenceEquals(op, Nothing) Then
            Return Nothing
        End If

        Return DirectCast(op.Accept(Me), INode)
    End Function

    ''' <summary>
    ''' Only role clauses take an extra operand; for every other operation the node is left
    ''' unchanged.
    ''' </summary>
    Private Sub AddAdditionalOperands(node As CustomClauseNode, theOperator As FunctionOperator)
        Select Case node.Operation
            Case ClauseTypeEnumHelper.HasRole,
                 ClauseTypeEnumHelper.NotHasRole
                Dim roleAdditionalOperand As OperandValue = New OperandValue()

                Dim roleKey As String = String.Empty
                ' Constants are scanned in operand order: a GUID-looking one becomes the key, and
                ' any other one sets the value paired with the key seen so far, each later value
                ' overwriting the earlier one. If the constants are X, then a GUID G, then Y, the
                ' first value is paired with no GUID but is replaced, ending as KeyValueData(G,
                ' Y); the key must therefore come before the value.
                For Each o As CriteriaOperator In theOperator.Operands
                    If TypeOf (o) Is ConstantValue Then
                        Dim theValue As ConstantValue = o

                        If VelbeNor.EvvaLinXpress.Control.SearchControl.IsGuid(theValue.Value.ToString()) Then
                            roleKey = theValue.Value.ToString()
                        Else
                            roleAdditionalOperand.Value = New KeyValueData(roleKey, theValue.Value.ToString())
                        End If
                    End If
                Next

                ' Exactly one operand is added for a role clause, even when no non-GUID constant
                ' was found and its Value was never set.
                node.AdditionalOperands.Add(roleAdditionalOperand)

        End Select

    End Sub
#End Region

End Class
End Namespace
