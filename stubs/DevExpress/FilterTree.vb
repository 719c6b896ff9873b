' Stand-in for DevExpress.Data.Filtering.Helpers: the filter tree interfaces (INode, IGroupNode,
' IClauseNode, INodeVisitor, INodesFactory, IBoundProperty(Collection)), ClauseType, GroupType and
' the two converters CriteriaToTreeProcessor and NodeToCriteriaProcessor. Written from the callers
' in src/EvvaLinXpress/Control, not from the real library.

Namespace DevExpress.Data.Filtering.Helpers

    ''' <summary>
    ''' This enum has fewer members than the DevExpress ClauseType, which also has others such as
    ''' NotBetween, IsNotNull, BeginsWith, EndsWith, AnyOf and NoneOf.
    ''' </summary>
    Public Enum ClauseType
        Equals
        DoesNotEqual
        Greater
        GreaterOrEqual
        Less
        LessOrEqual
        [Like]
        NotLike
        Contains
        DoesNotContain
        Between
        IsNull
        IsNullOrEmpty
        IsBeyondThisYear
        IsLaterThisYear
        IsLaterThisMonth
        IsNextWeek
        IsLaterThisWeek
        IsTomorrow
        IsToday
        IsYesterday
        IsEarlierThisWeek
        IsLastWeek
        IsEarlierThisMonth
        IsEarlierThisYear
        IsPriorThisYear
    End Enum

    Public Enum GroupType
        [And]
        [Or]
        NotAnd
        NotOr
    End Enum

    Public Interface INode
        Function Accept(visitor As INodeVisitor) As Object
        Sub SetParentNode(parentNode As IGroupNode)
    End Interface

    Public Interface IGroupNode
        Inherits INode
        ReadOnly Property NodeType As GroupType
        ReadOnly Property SubNodes As IList(Of INode)
    End Interface

    Public Interface IClauseNode
        Inherits INode
        ReadOnly Property Operation As ClauseType
        ReadOnly Property FirstOperand As OperandProperty
        ReadOnly Property AdditionalOperands As IList(Of CriteriaOperator)
    End Interface

    Public Interface INodeVisitor
        Function Visit(node As IClauseNode) As Object
        Function Visit(node As IGroupNode) As Object
    End Interface

    Public Interface INodesFactory
        ''' <summary>A group of the type holding the nodes, each given the group as parent.</summary>
        Function Create(type As GroupType, subNodes As IList(Of INode)) As IGroupNode
        Function CreateClause(type As ClauseType, firstOperand As OperandProperty, additionalOperands As ICollection(Of CriteriaOperator)) As IClauseNode
    End Interface

    Public Interface IBoundProperty
        ReadOnly Property IsList As Boolean
    End Interface

    Public Interface IBoundPropertyCollection
        ''' <summary>The bound property of that name, or Nothing.</summary>
        Function GetProperty(operand As OperandProperty) As IBoundProperty
    End Interface

    ''' <summary>Turns criteria into a tree of nodes. Criteria it cannot show are skipped: they
    ''' give Nothing and go to the skipped list.</summary>
    Public Class CriteriaToTreeProcessor
        Implements ICriteriaVisitor

        Private ReadOnly _factory As INodesFactory
        Private ReadOnly _skipped As IList(Of CriteriaOperator)

        Public Sub New(nodesFactory As INodesFactory, skippedHolder As IList(Of CriteriaOperator))
            _factory = nodesFactory
            _skipped = skippedHolder
        End Sub

        Protected ReadOnly Property Factory As INodesFactory
            Get
                Return _factory
            End Get
        End Property

        Public Shared Function GetTree(nodesFactory As INodesFactory, op As CriteriaOperator, skippedCriteria As IList(Of CriteriaOperator)) As INode
            Return New CriteriaToTreeProcessor(nodesFactory, skippedCriteria).Process(op)
        End Function

        Public Function Process(op As CriteriaOperator) As INode
            If op Is Nothing Then Return Nothing
            Return DirectCast(op.Accept(Me), INode)
        End Function

        Protected Function Skip(op As CriteriaOperator) As Object
            If _skipped IsNot Nothing AndAlso op IsNot Nothing Then _skipped.Add(op)
            Return Nothing
        End Function

        ''' <summary>A clause over the property; skipped when the first operand is not one.</summary>
        Protected Function CreateClauseNode(op As CriteriaOperator, type As ClauseType, firstOperand As CriteriaOperator, additionalOperands As ICollection(Of CriteriaOperator)) As Object
            Dim prop = TryCast(firstOperand, OperandProperty)
            If prop Is Nothing Then Return Skip(op)
            Return _factory.CreateClause(type, prop, additionalOperands)
        End Function

        Private Function CreateNodeForUnaryClause(theOperator As FunctionOperator, type As ClauseType) As Object
            If theOperator.Operands.Count <> 1 Then Return Skip(theOperator)
            Return CreateClauseNode(theOperator, type, theOperator.Operands(0), New CriteriaOperator() {})
        End Function

        Private Function DoStartsEndsContains(theOperator As FunctionOperator) As Object
            ' Only Contains has a clause type; starts/ends-with are kept as skipped criteria.
            If theOperator.OperatorType <> FunctionOperatorType.Contains OrElse theOperator.Operands.Count <> 2 Then Return Skip(theOperator)
            Return CreateClauseNode(theOperator, ClauseType.Contains, theOperator.Operands(0), New CriteriaOperator() {theOperator.Operands(1)})
        End Function

        Private Function VisitGroup(theOperator As GroupOperator) As Object Implements ICriteriaVisitor.Visit
            If Not [Enum].IsDefined(GetType(GroupOperatorType), theOperator.OperatorType) Then Return Skip(theOperator)
            Dim nodes As New List(Of INode)
            For Each operand In theOperator.Operands
                Dim node = Process(operand)
                If node IsNot Nothing Then nodes.Add(node)
            Next
            Return _factory.Create(If(theOperator.OperatorType = GroupOperatorType.And, GroupType.And, GroupType.Or), nodes)
        End Function

        Private Function VisitFunction(theOperator As FunctionOperator) As Object Implements ICriteriaVisitor.Visit
            Dim name = theOperator.OperatorType.ToString()
            Select Case theOperator.OperatorType
                Case FunctionOperatorType.IsNullOrEmpty
                    Return CreateNodeForUnaryClause(theOperator, ClauseType.IsNullOrEmpty)
                Case FunctionOperatorType.Contains, FunctionOperatorType.StartsWith, FunctionOperatorType.EndsWith
                    Return DoStartsEndsContains(theOperator)
            End Select
            If name.StartsWith("IsOutlookInterval", StringComparison.Ordinal) Then
                Return CreateNodeForUnaryClause(theOperator, CType([Enum].Parse(GetType(ClauseType), "Is" & name.Substring(17)), ClauseType))
            End If
            Return Skip(theOperator)
        End Function

        Private Function VisitUnary(theOperator As UnaryOperator) As Object Implements ICriteriaVisitor.Visit
            If theOperator.OperatorType = UnaryOperatorType.IsNull Then
                Return CreateClauseNode(theOperator, ClauseType.IsNull, theOperator.Operand, New CriteriaOperator() {})
            End If
            If theOperator.OperatorType <> UnaryOperatorType.Not Then Return Skip(theOperator)
            Dim binary = TryCast(theOperator.Operand, BinaryOperator)
            If binary IsNot Nothing AndAlso binary.OperatorType = BinaryOperatorType.Like Then
                Return CreateClauseNode(theOperator, ClauseType.NotLike, binary.LeftOperand, New CriteriaOperator() {binary.RightOperand})
            End If
            Dim func = TryCast(theOperator.Operand, FunctionOperator)
            If func IsNot Nothing AndAlso func.OperatorType = FunctionOperatorType.Contains AndAlso func.Operands.Count = 2 Then
                Return CreateClauseNode(theOperator, ClauseType.DoesNotContain, func.Operands(0), New CriteriaOperator() {func.Operands(1)})
            End If
            Dim node = Process(theOperator.Operand)
            Dim group = TryCast(node, IGroupNode)
            If group IsNot Nothing Then
                Dim flipped = {GroupType.NotAnd, GroupType.NotOr, GroupType.And, GroupType.Or}
                If Not [Enum].IsDefined(GetType(GroupType), group.NodeType) Then Return _factory.Create(GroupType.NotAnd, New List(Of INode) From {node})
                Return _factory.Create(flipped(CInt(group.NodeType)), New List(Of INode)(group.SubNodes))
            End If
            If node IsNot Nothing Then Return _factory.Create(GroupType.NotAnd, New List(Of INode) From {node})
            Return Skip(theOperator)
        End Function

        Private Function VisitBinary(theOperator As BinaryOperator) As Object Implements ICriteriaVisitor.Visit
            ' Equal … Like have the same order in both enums.
            If theOperator.OperatorType > BinaryOperatorType.Like OrElse Not TypeOf theOperator.RightOperand Is OperandValue Then Return Skip(theOperator)
            Return CreateClauseNode(theOperator, CType(CInt(theOperator.OperatorType), ClauseType), theOperator.LeftOperand, New CriteriaOperator() {theOperator.RightOperand})
        End Function

        Private Function VisitValue(theOperand As OperandValue) As Object Implements ICriteriaVisitor.Visit
            Return Skip(theOperand)
        End Function

        Private Function VisitProperty(theOperand As OperandProperty) As Object Implements ICriteriaVisitor.Visit
            Return Skip(theOperand)
        End Function
    End Class

    ''' <summary>Turns a node tree into criteria. A group gives its one operand alone, or Nothing
    ''' when empty; Not groups wrap the result in Not.</summary>
    Public Class NodeToCriteriaProcessor
        Implements INodeVisitor

        Private Shared Function Value(operands As IList(Of CriteriaOperator), index As Integer) As OperandValue
            Dim given = If(operands IsNot Nothing AndAlso index < operands.Count, TryCast(operands(index), OperandValue), Nothing)
            Return New OperandValue(If(given Is Nothing, Nothing, given.Value))
        End Function

        Private Shared Function Compare(first As CriteriaOperator, type As BinaryOperatorType, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator With {.LeftOperand = first, .OperatorType = type, .RightOperand = right}
        End Function

        Public Overridable Function Visit(clauseType As ClauseType, firstOperand As CriteriaOperator, additionalOperands As IList(Of CriteriaOperator)) As Object
            Select Case clauseType
                Case ClauseType.Equals To ClauseType.Like
                    Return Compare(firstOperand, CType(CInt(clauseType), BinaryOperatorType), Value(additionalOperands, 0))
                Case ClauseType.NotLike
                    Return Not Compare(firstOperand, BinaryOperatorType.Like, Value(additionalOperands, 0))
                Case ClauseType.Contains
                    Return New FunctionOperator(FunctionOperatorType.Contains, firstOperand, Value(additionalOperands, 0))
                Case ClauseType.DoesNotContain
                    Return Not New FunctionOperator(FunctionOperatorType.Contains, firstOperand, Value(additionalOperands, 0))
                Case ClauseType.Between
                    Return New GroupOperator(GroupOperatorType.And, Compare(firstOperand, BinaryOperatorType.GreaterOrEqual, Value(additionalOperands, 0)),
                                             Compare(firstOperand, BinaryOperatorType.LessOrEqual, Value(additionalOperands, 1)))
                Case ClauseType.IsNull
                    Return New UnaryOperator(UnaryOperatorType.IsNull, firstOperand)
                Case ClauseType.IsNullOrEmpty
                    Return New FunctionOperator(FunctionOperatorType.IsNullOrEmpty, firstOperand)
                Case ClauseType.IsBeyondThisYear To ClauseType.IsPriorThisYear
                    Dim type = [Enum].Parse(GetType(FunctionOperatorType), "IsOutlookInterval" & clauseType.ToString().Substring(2))
                    Return New FunctionOperator(CType(type, FunctionOperatorType), firstOperand)
            End Select
            Return Nothing
        End Function

        Public Overridable Function Visit(node As IClauseNode) As Object Implements INodeVisitor.Visit
            Return Visit(node.Operation, node.FirstOperand, node.AdditionalOperands)
        End Function

        Public Overridable Function Visit(node As IGroupNode) As Object Implements INodeVisitor.Visit
            Dim operands As New List(Of CriteriaOperator)
            For Each subNode In node.SubNodes
                Dim op = TryCast(subNode.Accept(Me), CriteriaOperator)
                If op IsNot Nothing Then operands.Add(op)
            Next
            If operands.Count = 0 Then Return Nothing
            Dim isOr = node.NodeType = GroupType.Or OrElse node.NodeType = GroupType.NotOr
            Dim known = [Enum].IsDefined(GetType(GroupType), node.NodeType)
            Dim type = If(known, If(isOr, GroupOperatorType.Or, GroupOperatorType.And), CType(CInt(node.NodeType), GroupOperatorType))
            Dim result = If(operands.Count = 1 AndAlso known, operands(0), New GroupOperator(type, operands))
            If node.NodeType = GroupType.NotAnd OrElse node.NodeType = GroupType.NotOr Then Return Not result
            Return result
        End Function
    End Class

End Namespace
