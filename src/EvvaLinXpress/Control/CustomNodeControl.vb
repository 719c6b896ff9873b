' Converts filter criteria into a filter-editor node tree by extending the library's
' criteria-to-tree processor, so that custom group types and custom function operators become
' custom nodes. Process sends each operator back through Accept to the matching Visit overload,
' and the group, function and unary overloads build their children by calling Process recursively.
' Several steps use reflection to reach the factory's non-public Model property and the base
' processor's non-public CreateNodeForUnaryClause and DoStartsEndsContains methods, so they depend
' on those names and signatures. GetTree is the entry point that creates a processor for one root
' operator.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors.Filtering

Namespace EvvaLinXpress.Control
    ''' <summary>
    ''' Re-implementing ICriteriaVisitor makes Accept call these private Visit overloads for group,
    ''' function and unary operators, while the other operator kinds keep the base class's visitor
    ''' methods.
    ''' </summary>
    Public Class CustomCriteriaToTreeProcessor : Inherits CriteriaToTreeProcessor
        Implements ICriteriaVisitor

        ''' <summary>
        ''' The node factory and the list of skipped criteria go straight to the base processor,
        ''' which owns them.
        ''' </summary>
        Public Sub New(nodesFactory As INodesFactory, skippedHolder As IList(Of CriteriaOperator))
            MyBase.New(nodesFactory, skippedHolder)
        End Sub

        ''' <summary>
        ''' If the integer group type passes GroupTypeEnumHelper.IsValidType, the result is a
        ''' CustomGroupNode. Otherwise And and Or become standard factory groups, and any other type
        ''' throws.
        ''' </summary>
        Private Function Visit(theOperator As GroupOperator) As Object Implements ICriteriaVisitor.Visit
            Dim grOp = GetType(ICriteriaVisitor).GetMethod("Visit", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public, Nothing, New Type() {GetType(GroupOperator)}, Nothing)
            ' The enum becomes an Integer so that it can be checked against the helper's group
            ' types and then matched in the Select Case below.
            Dim groupTypeValue = CInt(theOperator.OperatorType)
            If GroupTypeEnumHelper.IsValidType(groupTypeValue) Then
                ' Reads the factory's non-public Model property through reflection. TryCast gives
                ' Nothing when the value is not a WinFilterTreeNodeModel.
                Dim webModel = TryCast(Factory.GetType().GetProperty("Model", System.Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Factory), WinFilterTreeNodeModel)
                Dim customGroup = New CustomGroupNode(webModel) With {.NodeType = theOperator.OperatorType}
                For Each item As CriteriaOperator In theOperator.Operands
                    Dim childNode = Process(item)
                    ' Operands for which Process returns Nothing are dropped. Each kept child gets
                    ' its parent set before it is added, so it links back to the custom group.
                    If childNode IsNot Nothing Then
                        childNode.SetParentNode(customGroup)
                        customGroup.SubNodes.Add(childNode)
                    End If
                Next

                Return customGroup
            End If

            Select Case groupTypeValue
                Case GroupOperatorType.And, GroupOperatorType.Or
                    ' Starts as Or and switches to And only for an And operator, so only those two
                    ' types reach Factory.Create.
                    Dim gType = GroupType.Or
                    If theOperator.OperatorType = GroupOperatorType.And Then
                        gType = GroupType.And
                    End If
                    Dim result = New List(Of INode)()
                    For Each item As CriteriaOperator In theOperator.Operands
                        Dim returnValue = Process(item)
                        If returnValue IsNot Nothing Then
                            result.Add(returnValue)
                        End If
                    Next

                    Return Factory.Create(gType, result)
                Case Else
                    ' Any group type that is neither a helper type nor And/Or ends here, with the
                    ' type passed as the format argument.
                    Throw New UnknownObjectException("Unknown Group Type {0}.", theOperator.OperatorType)
            End Select
        End Function

        ''' <summary>
        ''' Custom functions become a CustomClauseNode. IsNullOrEmpty and the Outlook interval
        ''' functions go to the base CreateNodeForUnaryClause with a mapped ClauseType. StartsWith,
        ''' EndsWith and Contains go to the base DoStartsEndsContains. Everything else is skipped.
        ''' </summary>
        Private Function Visit(theOperator As FunctionOperator) As Object Implements ICriteriaVisitor.Visit
            Dim typeList = GetType(ICriteriaVisitor).GetMethods()
            Dim funOp = GetType(ICriteriaVisitor).GetMethod("Visit", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public, Nothing, New Type() {GetType(FunctionOperator)}, Nothing)
            If theOperator.OperatorType = FunctionOperatorType.Custom Then
                ' Get the model property value
                Dim webModel = TryCast(Factory.GetType().GetProperty("Model", System.Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Factory), WinFilterTreeNodeModel)
                Dim node = New CustomClauseNode(webModel)
                ' The first operand's text has braces and single quotes trimmed from both ends, so
                ' "{'HasRole'}" becomes "HasRole". That name is mapped to a number and turned into
                ' a ClauseType with Enum.ToObject.
                node.Operation = CType(System.Enum.ToObject(GetType(ClauseType), ClauseTypeEnumHelper.GetClauseTypeFromPropertyName(theOperator.Operands(0).ToString().Trim("{"c, "}"c, "'"c))), ClauseType)
                ' The second operand must be an OperandProperty. If it is not, FirstOperand is
                ' Nothing.
                node.FirstOperand = TryCast(theOperator.Operands(1), OperandProperty)
                AddAdditionalOperands(node, theOperator)

                Return node
            End If

            ' Both base methods are looked up by exact parameter types and then invoked on Me,
            ' which runs the base implementation with this processor's state.
            Dim createNodeForUnaryClauseCaller = GetType(CriteriaToTreeProcessor).GetMethod("CreateNodeForUnaryClause", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, New Type() {GetType(FunctionOperator), GetType(ClauseType)}, Nothing)
            Dim clauseOpVisitCaller = GetType(CriteriaToTreeProcessor).GetMethod("DoStartsEndsContains", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, New Type() {GetType(FunctionOperator)}, Nothing)
            ' Any exception from the reflected calls, including those Invoke wraps, is caught, and
            ' the operator then falls through to Skip below.
            Try
                Select Case theOperator.OperatorType
                    Case FunctionOperatorType.IsNullOrEmpty
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsNullOrEmpty})
                    Case FunctionOperatorType.StartsWith, FunctionOperatorType.EndsWith, FunctionOperatorType.Contains ' New Style
                        Return clauseOpVisitCaller.Invoke(Me, New Object() {theOperator})
                    ' Each Outlook interval function maps one-to-one to the ClauseType for the
                    ' same interval.
                    Case FunctionOperatorType.IsOutlookIntervalBeyondThisYear
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsBeyondThisYear})
                    Case FunctionOperatorType.IsOutlookIntervalLaterThisYear
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsLaterThisYear})
                    Case FunctionOperatorType.IsOutlookIntervalLaterThisMonth
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsLaterThisMonth})
                    Case FunctionOperatorType.IsOutlookIntervalNextWeek
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsNextWeek})
                    Case FunctionOperatorType.IsOutlookIntervalLaterThisWeek
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsLaterThisWeek})
                    Case FunctionOperatorType.IsOutlookIntervalTomorrow
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsTomorrow})
                    Case FunctionOperatorType.IsOutlookIntervalToday
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsToday})
                    Case FunctionOperatorType.IsOutlookIntervalYesterday
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsYesterday})
                    Case FunctionOperatorType.IsOutlookIntervalEarlierThisWeek
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsEarlierThisWeek})
                    Case FunctionOperatorType.IsOutlookIntervalLastWeek
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsLastWeek})
                    Case FunctionOperatorType.IsOutlookIntervalEarlierThisMonth
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsEarlierThisMonth})
                    Case FunctionOperatorType.IsOutlookIntervalEarlierThisYear
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsEarlierThisYear})
                    Case FunctionOperatorType.IsOutlookIntervalPriorThisYear
                        Return createNodeForUnaryClauseCaller.Invoke(Me, New Object() {theOperator, ClauseType.IsPriorThisYear})
                    ' Unlisted function types are skipped without raising an exception.
                    Case Else
                        Return Skip(theOperator)
                End Select
            Catch ex As Exception
            End Try
            ' Reached only when the Try block threw, because every case inside it returns.
            Return Skip(theOperator)
        End Function

        ''' <summary>
        ''' IsNull becomes a clause node with no extra operands. Not negates the processed operand:
        ''' standard groups flip type, valid custom group types and clause nodes are wrapped in a
        ''' Nand group, and anything else is skipped.
        ''' </summary>
        Private Function Visit(theOperator As UnaryOperator) As Object Implements ICriteriaVisitor.Visit
            If theOperator.OperatorType = UnaryOperatorType.IsNull Then
                Return CreateClauseNode(theOperator, ClauseType.IsNull, theOperator.Operand, New CriteriaOperator() {})
            ElseIf theOperator.OperatorType = UnaryOperatorType.Not Then
                Dim returnValue = TryCast(Process(theOperator.Operand), INode)
                ' The check is against the concrete GroupNode, but the node is read through
                ' IGroupNode. The flip pairs are And↔Nand and Or↔Nor, and the result is rebuilt
                ' from the same sub-nodes.
                If TypeOf returnValue Is GroupNode Then
                    Dim gnTmp = CType(returnValue, IGroupNode)
                    Dim grType As GroupType
                    Select Case (gnTmp.NodeType)
                        Case GroupType.And
                            grType = GroupType.Nand
                            Exit Select
                        Case GroupType.Or
                            grType = GroupType.Nor
                            Exit Select
                        Case GroupType.Nand
                            grType = GroupType.And
                            Exit Select
                        Case GroupType.Nor
                            grType = GroupType.Or
                            Exit Select
                        Case Else
                            ' verify a valid type and throw an 
                            If Not GroupTypeEnumHelper.IsValidType(gnTmp.NodeType) Then
                                Throw New UnknownObjectException("Error evaluting Unary operator operand; Invalid Group Type: {0}", gnTmp.NodeType)
                            Else
                                grType = GroupType.Nand ' Make compile happy
                                ' A valid custom group type has no negated pair, so the whole node
                                ' becomes the single child of a Nand group, which negates it.
                                Return Factory.Create(grType, New List(Of INode)(New INode() {returnValue}))
                            End If
                    End Select 'Switch

                    ' Try again flipped
                    Return Factory.Create(grType, gnTmp.SubNodes)
                ElseIf TypeOf returnValue Is IClauseNode Then
                    If theOperator.OperatorType <> UnaryOperatorType.Not Then
                        ' throw new error
                        Throw New UnknownObjectException("Error evaluting Unary operator operand; Invalid operatortype {0}", theOperator.OperatorType)
                    End If
                    ' A negated clause is wrapped in a CustomGroupNode of type Nand that holds
                    ' that clause as its only sub-node.
                    Dim webModel = TryCast(Factory.GetType().GetProperty("Model", System.Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Factory), WinFilterTreeNodeModel)
                    Dim retNode = New CustomGroupNode(webModel)
                    retNode.NodeType = GroupType.Nand
                    retNode.SubNodes.Add(returnValue)
                    Return retNode
                End If
            End If

            ' Reached for unary types other than IsNull and Not, and for Not when the processed
            ' operand is Nothing or is neither a group nor a clause.
            Return Skip(theOperator)
        End Function

        ''' <summary>
        ''' Each call builds a new processor, so skipped criteria collect only in the list passed to
        ''' that call. A Nothing root returns Nothing.
        ''' </summary>
        Public Shared Function GetTree(nodesFactory As INodesFactory, op As CriteriaOperator, skippedCriteria As IList(Of CriteriaOperator)) As INode
            Dim processor = New CustomCriteriaToTreeProcessor(nodesFactory, skippedCriteria)
            Return processor.Process(op)
        End Function

        ''' <summary>
        ''' A Nothing operator returns Nothing, which the Visit overloads treat as a child to drop.
        ''' Otherwise Accept dispatches to a Visit overload, and its result is returned as an INode.
        ''' </summary>
        Public Function Process(op As CriteriaOperator) As INode
            If Object.ReferenceEquals(op, Nothing) Then
                Return Nothing
            End If
            Return op.Accept(Me)
        End Function

        ''' <summary>
        ''' Acts only on HasRole and NotHasRole clauses, adding one OperandValue built from the
        ''' constant operands. Example: constants (a GUID string, "Admin") give KeyValueData(GUID
        ''' text, "Admin").
        ''' </summary>
        Private Sub AddAdditionalOperands(node As CustomClauseNode, theOperator As FunctionOperator)
            Select Case (node.Operation)
                Case ClauseTypeEnumHelper.HasRole, ClauseTypeEnumHelper.NotHasRole
                    Dim operand = New OperandValue()
                    Dim key = String.Empty
                    For Each item As CriteriaOperator In theOperator.Operands
                        ' Order matters: a non-GUID constant is paired with the last GUID seen
                        ' before it, or with an empty key if none came first. Each later non-GUID
                        ' constant overwrites the value.
                        If TypeOf item Is ConstantValue Then
                            Dim constantOperand = DirectCast(item, ConstantValue)
                            If SearchControl.IsGuid(constantOperand.Value.ToString()) Then
                                key = constantOperand.Value.ToString()
                            Else
                                operand.Value = New KeyValueData(key, constantOperand.Value.ToString())
                            End If
                        End If
                    Next

                    ' Exactly one OperandValue is appended even when no constant was found, in
                    ' which case its Value is left unset.
                    node.AdditionalOperands.Add(operand)
            End Select
        End Sub
    End Class
End Namespace
