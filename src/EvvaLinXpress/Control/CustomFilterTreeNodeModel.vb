' Filter tree model for a SearchControl that builds custom clause and group nodes, turns the tree
' into criteria through CustomNodeToCriteriaProcessor and rebuilds it through
' CustomCriteriaToTreeProcessor. Setting FilterString parses the text and passes it to
' FilterCriteria, which calls CreateTree only when the criteria change, and then signals a
' whole-tree rebuild. Menu text falls back to the custom helpers for values that the DevExpress
' enums do not define.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors.Filtering
Imports VelbeNor.EvvaLinObjectModelInformation

Namespace EvvaLinXpress.Control
    Public Class CustomFilterTreeNodeModel
        Inherits DevExpress.XtraEditors.Filtering.WinFilterTreeNodeModel

        Private _customSearchControl As SearchControl
        Public ReadOnly Property SearchControl As SearchControl
            Get
                Return _customSearchControl
            End Get
        End Property

        Public Sub New(ByVal control As DevExpress.XtraEditors.FilterControl)
            MyBase.New(control)
            ' The control must be a SearchControl: CType throws InvalidCastException for any other
            ' FilterControl, and GetDefaultOperation reads this field.
            _customSearchControl = CType(control, SearchControl)
        End Sub

        Public Overrides Function CreateClauseNode() As ClauseNode
            Return New CustomClauseNode(Me)
        End Function

        Public Overrides Function CreateGroupNode() As GroupNode
            Return New CustomGroupNode(Me)
        End Function

        Public Overrides Function ToCriteria(ByVal node As INode) As CriteriaOperator
            Return New CustomNodeToCriteriaProcessor().Process(node)
        End Function

        Public Overloads Property FilterCriteria() As CriteriaOperator
            Get
                ' With no tree there are no criteria; the FilterCriteria setter catches this
                ' exception to force the first build.
                If RootNode Is Nothing Then
                    Throw New System.InvalidOperationException
                End If
                Return ToCriteria(RootNode)
            End Get
            Set(ByVal value As CriteriaOperator)
                Try
                    ' Rebuilds only when the new criteria is Nothing, the current one is Nothing,
                    ' or their string forms differ, so assigning an equal filter keeps the
                    ' existing nodes and focus.
                    If ReferenceEquals(value, Nothing) OrElse ReferenceEquals(FilterCriteria, Nothing) OrElse value.ToString <> FilterCriteria.ToString Then
                        CreateTree(value)
                    End If
                Catch ex As System.InvalidOperationException
                    CreateTree(value)
                End Try
            End Set
        End Property

        Public Overloads Property FilterString() As String
            Get
                Return CriteriaToString(FilterCriteria)
            End Get
            Set(ByVal value As String)
                ' The rebuild event is raised even when the setter found the criteria unchanged
                ' and skipped CreateTree.
                FilterCriteria = CriteriaFromString(value)
                ModelChanged(New DevExpress.XtraEditors.FilterChangedEventArgs(DevExpress.XtraEditors.FilterChangedAction.RebuildWholeTree, Nothing))
            End Set
        End Property

        Public Overloads Sub CreateTree(ByVal criteria As CriteriaOperator)
            BeginUpdate()
            RootNode = Nothing
            Dim newNode As Node = CreateNodeFromCriteria(criteria)
            ' With no criteria, a default clause on the default property is created when
            ' AllowCreateDefaultClause is set; otherwise the group added below stays empty.
            If AllowCreateDefaultClause AndAlso newNode Is Nothing Then
                newNode = CreateCriteriaByDefaultProperty()
            End If
            ' If the RootNode setter throws for the built node, the root is cleared and the node
            ' is wrapped in a new group instead, so the root is never left Nothing.
            Try
                RootNode = newNode
            Catch ex As Exception
                RootNode = Nothing
            End Try
            If (RootNode Is Nothing) Then
                RootNode = CreateGroupNode()
                If (newNode IsNot Nothing) Then
                    RootNode.AddNode(newNode)
                End If
            End If
            FocusInfo = New FilterControlFocusInfo(RootNode, 0)
            EndUpdate()
        End Sub

        Public Function CreateNodeFromCriteria(criteria As CriteriaOperator) As Node
            Return CustomCriteriaToTreeProcessor.GetTree(CreateNodesFactory, criteria, Nothing)
        End Function

        Public Overrides Function GetMenuStringByType(type As ClauseType) As String
            ' Built-in clause types use the base text. Custom codes get their text from
            ' ClauseTypeEnumHelper, and an unknown code gives an empty string.
            If ClauseType.IsDefined(GetType(ClauseType), type) Then
                Return MyBase.GetMenuStringByType(type)
            End If
            Return ClauseTypeEnumHelper.GetMenuStringByClauseType(type)
        End Function

        Public Overrides Function GetMenuStringByType(type As GroupType) As String
            If GroupType.IsDefined(GetType(GroupType), type) Then
                Return MyBase.GetMenuStringByType(type)
            End If
            Return GroupTypeEnumHelper.GetMenuStringByGroupType(type)
        End Function

        Public Overrides Function GetDefaultOperation(properties As IBoundPropertyCollection, operandProperty As OperandProperty) As ClauseType
            ' A property missing from ObjectLookup, or a missing ObjectLookup, counts as
            ' UnkownType. Numbers, versions and dates default to Greater, and every other type
            ' defaults to Equals.
            Dim propertyDataType As DataTypeEnum = If(_customSearchControl.ObjectLookup IsNot Nothing AndAlso _customSearchControl.ObjectLookup.ContainsKey(operandProperty.PropertyName), _
                                                        _customSearchControl.ObjectLookup(operandProperty.PropertyName).DataType, DataTypeEnum.UnkownType)
            Select Case propertyDataType
                Case DataTypeEnum.TypeNumber, DataTypeEnum.TypeVersion, DataTypeEnum.TypeDate
                    Return ClauseType.Greater
                Case DataTypeEnum.TypeText, DataTypeEnum.TypeAssigned, DataTypeEnum.TypeEquality, DataTypeEnum.TypeRole
                    Return ClauseType.Equals
                Case DataTypeEnum.TypeBoolean
                    Return ClauseType.Equals
                Case Else
                    Return ClauseType.Equals
            End Select
        End Function

    End Class
End Namespace
