' Turns filter tree nodes into criteria, handing built-in clause and group types to the DevExpress
' base processor and building criteria for the custom codes itself. Custom clauses become either
' function-style criteria parsed from text or Custom FunctionOperator objects. Custom groups are
' folded operand by operand through CustomCombine, which merges nested groups of the same type
' into one. Process re-enters these Visit overloads through node.Accept, so nested groups recurse
' through the same code.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports VelbeNor.EvvaLinObjectModelInformation

Namespace EvvaLinXpress.Control
    Public Class CustomNodeToCriteriaProcessor
        Inherits NodeToCriteriaProcessor

        ''' <summary>
        ''' A clause code that ClauseType does not define is kept in a CustomCriteriaOperator with
        ''' only the first operand, and any additional operands are not carried over.
        ''' </summary>
        Public Overrides Function Visit(ByVal clauseType As ClauseType, firstOperand As CriteriaOperator, additionalOperands As IList(Of CriteriaOperator)) As Object
            If [Enum].IsDefined(GetType(ClauseType), clauseType) Then
                Return MyBase.Visit(clauseType, firstOperand, additionalOperands)
            Else
                Return New CustomCriteriaOperator(firstOperand, clauseType)
            End If
        End Function

        Public Overrides Function Visit(icn As IClauseNode) As Object
            If ClauseType.IsDefined(GetType(ClauseType), icn.Operation) Then
                Return MyBase.Visit(icn)
            Else
                ' Each branch reads FirstOperand or AdditionalOperands(0). An empty operand list,
                ' a missing first operand or a failed parse throws inside the Try, and the method
                ' then returns Nothing instead of criteria.
                Dim operationType As Integer = icn.Operation
                Try
                    If operationType = ClauseTypeEnumHelper.NotBeginsWith Then
                        ' Negates the built-in StartsWith over the first operand and the first
                        ' additional operand.
                        Return Not New FunctionOperator(FunctionOperatorType.StartsWith, New CriteriaOperator() {icn.FirstOperand, icn.AdditionalOperands(0)})
                    ElseIf operationType = ClauseTypeEnumHelper.IsTrue Then
                        ' IsTrue and IsFalse are built as Custom function operators whose first
                        ' operand is the enum member's name as a value and whose second is the
                        ' property, so no text is parsed.
                        Dim crit As New FunctionOperator
                        crit.OperatorType = FunctionOperatorType.Custom
                        crit.Operands.Add(New OperandValue(DataTypeComparersEnum.IsTrue.ToString))
                        crit.Operands.Add(New OperandProperty(icn.FirstOperand.PropertyName))
                        Return crit
                    ElseIf operationType = ClauseTypeEnumHelper.IsFalse Then
                        Dim crit As New FunctionOperator
                        crit.OperatorType = FunctionOperatorType.Custom
                        crit.Operands.Add(New OperandValue(DataTypeComparersEnum.IsFalse.ToString))
                        crit.Operands.Add(New OperandProperty(icn.FirstOperand.PropertyName))
                        Return crit
                    ElseIf operationType = ClauseTypeEnumHelper.IsAssigned Then
                        ' The enum member's name becomes the function name, e.g. property Locked
                        ' gives the text IsAssigned(Locked) to parse.
                        Return CriteriaOperator.Parse(String.Format("{0}({1})", DataTypeComparersEnum.IsAssigned.ToString, icn.FirstOperand.PropertyName))
                    ElseIf operationType = ClauseTypeEnumHelper.IsNotAssigned Then
                        Return CriteriaOperator.Parse(String.Format("{0}({1})", DataTypeComparersEnum.IsNotAssigned.ToString, icn.FirstOperand.PropertyName))
                    ElseIf operationType = ClauseTypeEnumHelper.HasRole Then
                        Dim methodname As String = DataTypeComparersEnum.HasRole.ToString
                        Dim propertyname As String = EscapeChars(icn.FirstOperand.PropertyName)
                        ' Stays empty when the operand's value is Nothing, which yields
                        ' HasRole(property) with no further argument.
                        Dim propertyvalue As String = String.Empty
                        If (CType(icn.AdditionalOperands(0), OperandValue).Value IsNot Nothing) Then
                            ' A KeyValueData supplies two quoted arguments, key then value; any
                            ' other value is passed as one quoted argument from its ToString.
                            ' Single quotes are doubled in both cases, so property Door-1 with key
                            ' admin and value O'Neil becomes HasRole(Door@-1,'admin','O''Neil').
                            Dim pv = TryCast(CType(icn.AdditionalOperands(0), OperandValue).Value, KeyValueData)
                            If pv IsNot Nothing Then
                                propertyvalue = String.Format(",'{0}','{1}'", pv.Key.Replace("'", "''"), pv.Value.Replace("'", "''"))
                            Else
                                propertyvalue = String.Format(",'{0}'", CType(icn.AdditionalOperands(0), OperandValue).Value.ToString.Replace("'", "''"))
                            End If
                        End If
                        Return CriteriaOperator.Parse(String.Format("{0}({1}{2})", methodname, propertyname, propertyvalue))
                    ElseIf operationType = ClauseTypeEnumHelper.NotHasRole Then
                        ' Built the same way as HasRole, apart from the function name and a space
                        ' after the comma between key and value.
                        Dim methodname As String = DataTypeComparersEnum.NotHasRole.ToString
                        Dim propertyname As String = EscapeChars(icn.FirstOperand.PropertyName)
                        Dim propertyvalue As String = String.Empty
                        If (CType(icn.AdditionalOperands(0), OperandValue).Value IsNot Nothing) Then
                            Dim pv = TryCast(CType(icn.AdditionalOperands(0), OperandValue).Value, KeyValueData)
                            If pv IsNot Nothing Then
                                propertyvalue = String.Format(",'{0}', '{1}'", pv.Key.Replace("'", "''"), pv.Value.Replace("'", "''"))
                            Else
                                propertyvalue = String.Format(",'{0}'", CType(icn.AdditionalOperands(0), OperandValue).Value.ToString.Replace("'", "''"))
                            End If
                        End If
                        Return CriteriaOperator.Parse(String.Format("{0}({1}{2})", methodname, propertyname, propertyvalue))
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try
                ' Reached only for a code outside ClauseType that matches none of the seven custom
                ' codes.
                Throw New UnknownObjectException("You need to implement the operation in the Visit method: {0}", operationType)
            End If
        End Function

        Public Overrides Function Visit(ign As IGroupNode) As Object
            ' Sub-node criteria are combined left to right starting from Nothing, so the first
            ' step produces a one-operand group that later steps extend.
            If Not GroupType.IsDefined(GetType(GroupType), ign.NodeType) Then
                Dim commonCriterium As CriteriaOperator = Nothing
                For Each nd As INode In ign.SubNodes
                    commonCriterium = CustomCombine(ign.NodeType, commonCriterium, Process(nd))
                Next
                Return commonCriterium
            Else
                Return MyBase.Visit(ign)
            End If
        End Function

        Public Function Process(ByVal node As INode) As CriteriaOperator
            Return node.Accept(Me)
        End Function

        Private Function CustomCombine(ByVal opType As Integer, ByVal left As CriteriaOperator, ByVal right As CriteriaOperator) As CriteriaOperator
            ' Group types that GroupTypeEnumHelper does not accept fall back to
            ' GroupOperator.Combine when GroupType defines them; anything else throws.
            If Not GroupTypeEnumHelper.IsValidType(opType) Then
                If GroupType.IsDefined(GetType(GroupType), opType) Then
                    Return GroupOperator.Combine(CType(opType, GroupOperatorType), left, right)
                Else
                    Throw New UnknownObjectException("Custom Group Type Not Recognized as Valid: {0}", opType)
                End If
            End If

            ' A Nothing side yields a group holding just the other side, which is how the first
            ' sub-node becomes a group.
            If ReferenceEquals(left, Nothing) Then
                Return New GroupOperator(CType(opType, GroupOperatorType), right)
            End If
            If ReferenceEquals(right, Nothing) Then
                Return New GroupOperator(CType(opType, GroupOperatorType), left)
            End If
            ' A side that is already a group of the same type is flattened into the new one, while
            ' a group of another type stays nested as one operand. With three sub-nodes A, B and C
            ' this gives [A], then [A,B], then a single group [A,B,C].
            Dim leftGroupOper As GroupOperator = TryCast(left, GroupOperator)
            If Not ReferenceEquals(leftGroupOper, Nothing) _
                AndAlso CType(leftGroupOper.OperatorType, Integer) <> opType Then
                leftGroupOper = Nothing
            End If
            Dim rightGroupOper As GroupOperator = TryCast(right, GroupOperator)
            If Not ReferenceEquals(rightGroupOper, Nothing) _
                AndAlso CType(rightGroupOper.OperatorType, Integer) <> opType Then
                rightGroupOper = Nothing
            End If

            Dim nodes As New List(Of CriteriaOperator)()

            If ReferenceEquals(leftGroupOper, Nothing) Then
                nodes.Add(left)
            Else
                nodes.AddRange(leftGroupOper.Operands)
            End If
            If ReferenceEquals(rightGroupOper, Nothing) Then
                nodes.Add(right)
            Else
                nodes.AddRange(rightGroupOper.Operands)
            End If

            Return New GroupOperator(CType(opType, GroupOperatorType), nodes)
        End Function

        Private Function EscapeChars(ByVal s As String) As String
            ' Only "-" is reserved, and each occurrence is prefixed with "@", so a-b becomes a@-b
            ' before the name is placed in the parsed text.
            Dim ReservedChars As New List(Of String)() From {
                "-"
            }
            Dim EscapeSequence As String = "@"
            For Each c As String In ReservedChars
                s = s.Replace(c, EscapeSequence & c)
            Next
            Return s
        End Function

    End Class

End Namespace
