' Stand-in for DevExpress.XtraEditors.Filtering: the filter tree model (FilterTreeNodeModel,
' WinFilterTreeNodeModel, FilterControlNodesFactory), its nodes (Node, GroupNode, ClauseNode), the
' editable elements and focus, the filter columns and the menu event arguments. Written from the
' callers in src/EvvaLinXpress/Control, not from the real library.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors.Filtering

    Public Enum ElementType
        [Property]
        FieldName
        Operation
        Value
        Group
        NodeAdd
        NodeRemove
        Clause = Operation
    End Enum

    ''' <summary>The group menu's own commands, as item tags.</summary>
    Friend Enum GroupMenuCommand
        AddCondition
        AddGroup
        Remove
    End Enum

    Public Class NodeEditableElement
        Friend Sub New(type As ElementType, text As String)
            ElementType = type
            Me.Text = text
        End Sub

        Public ReadOnly Property ElementType As ElementType
        Public Property Text As String
        Public Property TextAfter As String = " "
        ''' <summary>Index into AdditionalOperands, for a value element.</summary>
        Friend Property ValueIndex As Integer
    End Class

    Public Class FilterControlFocusInfo
        Public Sub New(node As Node, elementIndex As Integer)
            Me.Node = node
            Me.ElementIndex = elementIndex
        End Sub

        Public ReadOnly Property Node As Node
        Public ReadOnly Property ElementIndex As Integer

        ''' <summary>The next element: in this node, else the first of the next node in the tree.</summary>
        Public Function OnRight() As FilterControlFocusInfo
            If Node Is Nothing Then Return Me
            If ElementIndex + 1 < Node.GetElements().Count Then Return New FilterControlFocusInfo(Node, ElementIndex + 1)
            Dim order = Node.Model.NodesInOrder()
            Dim index = order.IndexOf(Node)
            If index >= 0 AndAlso index + 1 < order.Count Then Return New FilterControlFocusInfo(order(index + 1), 0)
            Return Me
        End Function
    End Class

    Public MustInherit Class Node
        Implements INode

        Private ReadOnly _model As FilterTreeNodeModel
        Private _parent As GroupNode
        Private ReadOnly _elements As New List(Of NodeEditableElement)

        Public Sub New(model As FilterTreeNodeModel)
            _model = model
        End Sub

        Public ReadOnly Property Model As FilterTreeNodeModel
            Get
                Return _model
            End Get
        End Property

        Public ReadOnly Property ParentNode As GroupNode
            Get
                Return _parent
            End Get
        End Property

        Public Property FocusInfo As FilterControlFocusInfo
            Get
                Return _model.FocusInfo
            End Get
            Set(value As FilterControlFocusInfo)
                _model.FocusInfo = value
            End Set
        End Property

        Public Sub SetParentNode(parentNode As IGroupNode) Implements INode.SetParentNode
            _parent = DirectCast(parentNode, GroupNode)
        End Sub

        ''' <summary>Adds a sub node; only a group holds any.</summary>
        Public Sub AddNode(node As Node)
            Dim group = TryCast(Me, GroupNode)
            If group Is Nothing Then Throw New InvalidOperationException("Only a group node holds sub nodes.")
            node.SetParentNode(group)
            group.SubNodes.Add(node)
        End Sub

        Public Function AddEditableElement(type As ElementType, text As String) As NodeEditableElement
            Dim element As New NodeEditableElement(type, text)
            _elements.Add(element)
            Return element
        End Function

        ''' <summary>The elements as they stand now.</summary>
        Friend Function GetElements() As List(Of NodeEditableElement)
            _elements.Clear()
            BuildElements()
            Return New List(Of NodeEditableElement)(_elements)
        End Function

        Friend Overridable Sub BuildElements()
        End Sub

        Protected Overridable Sub NodeChanged(action As FilterChangedAction, node As Node)
            _model.OnNodeChanged(action, node)
        End Sub

        Protected Sub NodeChanged(action As FilterChangedAction)
            NodeChanged(action, Me)
        End Sub

        ''' <summary>Applies what the user picked for the element. Here: removing the node.</summary>
        Protected Overridable Sub ChangeElement(element As NodeEditableElement, value As Object)
            If element IsNot Nothing AndAlso element.ElementType = ElementType.NodeRemove AndAlso _parent IsNot Nothing Then
                Dim parent = _parent
                parent.SubNodes.Remove(Me)
                _parent = Nothing
                _model.FocusInfo = New FilterControlFocusInfo(parent, 0)
                _model.OnNodeChanged(FilterChangedAction.RemoveNode, parent)
            End If
        End Sub

        Friend Sub ApplyElement(element As NodeEditableElement, value As Object)
            ChangeElement(element, value)
        End Sub

        Public MustOverride Function Accept(visitor As INodeVisitor) As Object Implements INode.Accept
    End Class

    Public Class GroupNode
        Inherits Node
        Implements IGroupNode

        Private ReadOnly _subNodes As New List(Of INode)

        Public Sub New(model As FilterTreeNodeModel)
            MyBase.New(model)
        End Sub

        ''' <summary>Any Integer is kept, so custom group types outside the enum survive.</summary>
        Public Property NodeType As GroupType Implements IGroupNode.NodeType

        Public ReadOnly Property SubNodes As IList(Of INode) Implements IGroupNode.SubNodes
            Get
                Return _subNodes
            End Get
        End Property

        Friend Overrides Sub BuildElements()
            AddEditableElement(ElementType.Group, Model.GetMenuStringByType(NodeType))
            AddEditableElement(ElementType.NodeAdd, "@+")
            If ParentNode IsNot Nothing Then AddEditableElement(ElementType.NodeRemove, "@-")
        End Sub

        ''' <summary>A group type (boxed GroupType or Integer), or a group menu command.</summary>
        Protected Overrides Sub ChangeElement(element As NodeEditableElement, value As Object)
            Dim command As GroupMenuCommand? = Nothing
            If TypeOf value Is GroupMenuCommand Then command = DirectCast(value, GroupMenuCommand)
            If element IsNot Nothing AndAlso element.ElementType = ElementType.NodeAdd Then command = GroupMenuCommand.AddCondition
            If command = GroupMenuCommand.Remove Then
                MyBase.ChangeElement(New NodeEditableElement(ElementType.NodeRemove, ""), Nothing)
            ElseIf command.HasValue Then
                Dim added As Node
                If command = GroupMenuCommand.AddGroup Then
                    Dim group = Model.CreateGroupNode()
                    group.NodeType = GroupType.And
                    added = group
                Else
                    added = Model.CreateCriteriaByDefaultProperty()
                End If
                If added Is Nothing Then Return
                AddNode(added)
                Model.FocusInfo = New FilterControlFocusInfo(added, 0)
                NodeChanged(FilterChangedAction.AddNode, added)
            ElseIf TypeOf value Is GroupType OrElse TypeOf value Is Integer Then
                NodeType = CType(CInt(value), GroupType)
                NodeChanged(FilterChangedAction.ValueChanged)
            Else
                MyBase.ChangeElement(element, value)
            End If
        End Sub

        Public Overrides Function Accept(visitor As INodeVisitor) As Object
            Return visitor.Visit(DirectCast(Me, IGroupNode))
        End Function
    End Class

    Public Class ClauseNode
        Inherits Node
        Implements IClauseNode

        Private ReadOnly _additionalOperands As New List(Of CriteriaOperator)

        Public Sub New(model As FilterTreeNodeModel)
            MyBase.New(model)
        End Sub

        ''' <summary>Any Integer is kept, so custom clause types outside the enum survive.</summary>
        Public Property Operation As ClauseType Implements IClauseNode.Operation
        Public Property FirstOperand As OperandProperty Implements IClauseNode.FirstOperand

        Public ReadOnly Property AdditionalOperands As IList(Of CriteriaOperator) Implements IClauseNode.AdditionalOperands
            Get
                Return _additionalOperands
            End Get
        End Property

        Public ReadOnly Property FilterProperties As IBoundPropertyCollection
            Get
                Return Model.FilterProperties
            End Get
        End Property

        ''' <summary>No clause here takes a growing list of values.</summary>
        Protected Function CanAddCollectionItem() As Boolean
            Return False
        End Function

        ''' <summary>A list property needs an aggregate node instead of this clause.</summary>
        Protected Function IsRequireChangeNodeType(prop As IBoundProperty) As Boolean
            Return prop IsNot Nothing AndAlso prop.IsList
        End Function

        ''' <summary>Pads or trims the values to what the operation takes; custom operations are left alone.</summary>
        Public Sub ValidateAdditionalOperands()
            If Not [Enum].IsDefined(GetType(ClauseType), Operation) Then Return
            Dim count = 1
            If Operation = ClauseType.Between Then count = 2
            If Operation >= ClauseType.IsNull Then count = 0
            FilterControlHelpers.ForceAdditionalParamsCount(_additionalOperands, count)
        End Sub

        ''' <summary>Brings the values to the field's type; a value that does not convert is cleared.</summary>
        Public Sub UpdateAdditionalOperands()
            Dim column = Model.FindColumn(FirstOperand)
            For i = 0 To _additionalOperands.Count - 1
                Dim operand = TryCast(_additionalOperands(i), OperandValue)
                If operand Is Nothing Then
                    _additionalOperands(i) = New OperandValue()
                ElseIf column IsNot Nothing AndAlso column.ColumnType IsNot Nothing AndAlso operand.Value IsNot Nothing AndAlso Not column.ColumnType.IsInstanceOfType(operand.Value) Then
                    Try
                        operand.Value = Convert.ChangeType(operand.Value, column.ColumnType, Globalization.CultureInfo.CurrentCulture)
                    Catch ex As Exception
                        operand.Value = Nothing
                    End Try
                End If
            Next
        End Sub

        ''' <summary>The field changed; the operation is kept.</summary>
        Protected Overridable Sub ClauseNodeFirstOperandChanged(newProp As OperandProperty, elementIndex As Integer)
            FirstOperand = newProp
            ValidateAdditionalOperands()
            Model.FocusInfo = New FilterControlFocusInfo(Me, elementIndex + 1)
            NodeChanged(FilterChangedAction.FieldNameChange)
        End Sub

        Friend Sub ChangeFirstOperand(newProp As OperandProperty, elementIndex As Integer)
            ClauseNodeFirstOperandChanged(newProp, elementIndex)
        End Sub

        Protected Sub BuildValueElements()
            For i = 0 To _additionalOperands.Count - 1
                Dim element = AddEditableElement(ElementType.Value, ValueText(_additionalOperands(i)))
                element.ValueIndex = i
                If Operation = ClauseType.Between AndAlso i = 0 Then element.TextAfter = " and "
            Next
        End Sub

        Private Shared Function ValueText(operand As CriteriaOperator) As String
            Dim value = TryCast(operand, OperandValue)?.Value
            If value Is Nothing Then Return "<enter a value>"
            If TypeOf value Is DateTime Then Return CDate(value).ToShortDateString()
            Return value.ToString()
        End Function

        Friend Overrides Sub BuildElements()
            Dim column = Model.FindColumn(FirstOperand)
            AddEditableElement(ElementType.Property, If(column IsNot Nothing, column.ColumnCaption, If(FirstOperand?.PropertyName, "<select a field>")))
            AddEditableElement(ElementType.Operation, Model.GetMenuStringByType(Operation))
            BuildValueElements()
            If CanAddCollectionItem() Then AddEditableElement(ElementType.NodeAdd, "@+")
            AddEditableElement(ElementType.NodeRemove, "@-")
        End Sub

        ''' <summary>Operation: a boxed ClauseType or Integer. Value: the edited value. Property: a
        ''' FilterColumn or OperandProperty.</summary>
        Protected Overrides Sub ChangeElement(element As NodeEditableElement, value As Object)
            Select Case If(element Is Nothing, ElementType.NodeAdd, element.ElementType)
                Case ElementType.Operation
                    Operation = CType(CInt(value), ClauseType)
                    ValidateAdditionalOperands()
                    NodeChanged(FilterChangedAction.OperationChanged)
                Case ElementType.Value
                    Dim operand = TryCast(value, OperandValue)
                    FilterControlHelpers.ForceAdditionalParamsCount(_additionalOperands, Math.Max(_additionalOperands.Count, element.ValueIndex + 1))
                    _additionalOperands(element.ValueIndex) = If(operand, New OperandValue(value))
                    NodeChanged(FilterChangedAction.ValueChanged)
                Case ElementType.Property, ElementType.FieldName
                    Dim column = TryCast(value, FilterColumn)
                    Dim prop = If(column IsNot Nothing, New OperandProperty(column.FieldName), TryCast(value, OperandProperty))
                    If prop IsNot Nothing Then ClauseNodeFirstOperandChanged(prop, 0)
                Case Else
                    MyBase.ChangeElement(element, value)
            End Select
        End Sub

        Public Overrides Function Accept(visitor As INodeVisitor) As Object
            Return visitor.Visit(DirectCast(Me, IClauseNode))
        End Function
    End Class

    ''' <summary>Holds the tree, the focus and the update count, and tells the control of changes.
    ''' It never rebuilds the tree by itself.</summary>
    Public MustInherit Class FilterTreeNodeModel
        Friend Owner As FilterControl
        Private _rootNode As Node
        Private _updateCount As Integer
        Private _pending As FilterChangedEventArgs

        Public Property AllowCreateDefaultClause As Boolean
        Public Property FocusInfo As FilterControlFocusInfo

        ''' <summary>Only a group may be the root.</summary>
        Public Property RootNode As Node
            Get
                Return _rootNode
            End Get
            Set(value As Node)
                If value IsNot Nothing AndAlso Not TypeOf value Is GroupNode Then Throw New ArgumentException("The root node must be a group node.")
                _rootNode = value
            End Set
        End Property

        Public ReadOnly Property FilterProperties As IBoundPropertyCollection
            Get
                Return If(Owner Is Nothing, Nothing, Owner.FilterColumns)
            End Get
        End Property

        Friend Function FindColumn(prop As OperandProperty) As FilterColumn
            If prop Is Nothing OrElse Owner Is Nothing Then Return Nothing
            Return TryCast(Owner.FilterColumns.GetProperty(prop), FilterColumn)
        End Function

        Friend Function NodesInOrder() As List(Of Node)
            Dim result As New List(Of Node)
            Dim add As Action(Of Node) = Sub(n)
                                             result.Add(n)
                                             Dim group = TryCast(n, GroupNode)
                                             If group IsNot Nothing Then
                                                 For Each child As Node In group.SubNodes
                                                     add(child)
                                                 Next
                                             End If
                                         End Sub
            If _rootNode IsNot Nothing Then add(_rootNode)
            Return result
        End Function

        Public Overridable Function CreateClauseNode() As ClauseNode
            Return New ClauseNode(Me)
        End Function

        Public Overridable Function CreateGroupNode() As GroupNode
            Return New GroupNode(Me)
        End Function

        ''' <summary>
        ''' Only a plain clause node in this stub. In DevExpress this makes an aggregate node, the
        ''' node kind used to filter on a list property.
        ''' </summary>
        Public Overridable Function CreateAggregateNode() As ClauseNode
            Return CreateClauseNode()
        End Function

        Public Overridable Function ToCriteria(node As INode) As CriteriaOperator
            If node Is Nothing Then Return Nothing
            Return TryCast(node.Accept(New NodeToCriteriaProcessor()), CriteriaOperator)
        End Function

        ''' <summary>
        ''' The text comes from the enum name, with a space put before each inner capital and all
        ''' but the first letter lowercased, so NotEqual gives "Not equal" and a value outside the
        ''' enum gives its number. DevExpress takes these menu strings from its localizer instead.
        ''' </summary>
        Public Overridable Function GetMenuStringByType(type As ClauseType) As String
            If Not [Enum].IsDefined(GetType(ClauseType), type) Then Return CInt(type).ToString()
            Dim words = System.Text.RegularExpressions.Regex.Replace(type.ToString(), "(\B[A-Z])", " $1")
            Return words.Substring(0, 1) & words.Substring(1).ToLowerInvariant()
        End Function

        Public Overridable Function GetMenuStringByType(type As GroupType) As String
            If Not [Enum].IsDefined(GetType(GroupType), type) Then Return CInt(type).ToString()
            Return System.Text.RegularExpressions.Regex.Replace(type.ToString(), "(\B[A-Z])", " $1")
        End Function

        Public Overridable Function GetDefaultOperation(properties As IBoundPropertyCollection, operandProperty As OperandProperty) As ClauseType
            Return ClauseType.Equals
        End Function

        ''' <summary>Text clauses need a text field; ordering clauses no Boolean one. Nothing-safe.</summary>
        Public Function IsValidClause(prop As IBoundProperty, clause As ClauseType) As Boolean
            If Not [Enum].IsDefined(GetType(ClauseType), clause) Then Return False
            Dim type = If(TryCast(prop, FilterColumn)?.ColumnType, GetType(Object))
            Select Case clause
                Case ClauseType.Like, ClauseType.NotLike, ClauseType.Contains, ClauseType.DoesNotContain, ClauseType.IsNullOrEmpty
                    Return type Is GetType(String) OrElse type Is GetType(Object)
                Case ClauseType.Greater To ClauseType.LessOrEqual, ClauseType.Between
                    Return type IsNot GetType(Boolean)
                Case ClauseType.IsBeyondThisYear To ClauseType.IsPriorThisYear
                    Return type Is GetType(DateTime) OrElse type Is GetType(Object)
            End Select
            Return True
        End Function

        ''' <summary>A new condition on the first column, or Nothing without columns.</summary>
        Public Function CreateCriteriaByDefaultProperty() As ClauseNode
            If Owner Is Nothing OrElse Owner.FilterColumns.Count = 0 Then Return Nothing
            Dim node = CreateClauseNode()
            node.FirstOperand = New OperandProperty(Owner.FilterColumns(0).FieldName)
            node.Operation = GetDefaultOperation(FilterProperties, node.FirstOperand)
            node.ValidateAdditionalOperands()
            Return node
        End Function

        Public Function CreateNodesFactory() As INodesFactory
            Return New FilterControlNodesFactory(Me)
        End Function

        Public Function CriteriaToString(criteria As CriteriaOperator) As String
            Return CriteriaToBasicStyleParameterlessProcessor.ToString(criteria)
        End Function

        Public Function CriteriaFromString(text As String) As CriteriaOperator
            Return CriteriaOperator.Parse(text)
        End Function

        Public Sub BeginUpdate()
            _updateCount += 1
        End Sub

        Public Sub EndUpdate()
            EndUpdate(If(_pending Is Nothing, FilterChangedAction.RebuildWholeTree, _pending.Action), _pending?.CurrentNode)
        End Sub

        Public Sub EndUpdate(action As FilterChangedAction, node As Node)
            _updateCount = Math.Max(0, _updateCount - 1)
            If _updateCount = 0 Then
                _pending = Nothing
                ModelChanged(New FilterChangedEventArgs(action, node))
            End If
        End Sub

        Friend Sub OnNodeChanged(action As FilterChangedAction, node As Node)
            If _updateCount > 0 Then
                _pending = New FilterChangedEventArgs(action, node)
            Else
                ModelChanged(New FilterChangedEventArgs(action, node))
            End If
        End Sub

        Protected Friend Overridable Sub ModelChanged(e As FilterChangedEventArgs)
            If Owner IsNot Nothing Then Owner.OnModelChanged(e)
        End Sub

        ''' <summary>The base tree for FilterControl.FilterCriteria: a lone clause goes into an And group.</summary>
        Friend Sub SetCriteria(criteria As CriteriaOperator)
            BeginUpdate()
            Dim node = TryCast(CriteriaToTreeProcessor.GetTree(CreateNodesFactory(), criteria, Nothing), Node)
            Dim root = TryCast(node, GroupNode)
            If root Is Nothing Then
                root = CreateGroupNode()
                If node IsNot Nothing Then root.AddNode(node)
            End If
            RootNode = root
            FocusInfo = New FilterControlFocusInfo(root, 0)
            EndUpdate(FilterChangedAction.RebuildWholeTree, Nothing)
        End Sub
    End Class

    Public Class WinFilterTreeNodeModel
        Inherits FilterTreeNodeModel

        Public Sub New(control As FilterControl)
            Owner = control
        End Sub
    End Class

    Public Class FilterControlNodesFactory
        Implements INodesFactory

        Private ReadOnly _model As FilterTreeNodeModel

        Public Sub New(model As FilterTreeNodeModel)
            _model = model
        End Sub

        Private ReadOnly Property Model As FilterTreeNodeModel
            Get
                Return _model
            End Get
        End Property

        Public Function Create(type As GroupType, subNodes As IList(Of INode)) As IGroupNode Implements INodesFactory.Create
            Dim group = Model.CreateGroupNode()
            group.NodeType = type
            For Each node In subNodes.ToList()
                node.SetParentNode(group)
                group.SubNodes.Add(node)
            Next
            Return group
        End Function

        Public Function CreateClause(type As ClauseType, firstOperand As OperandProperty, additionalOperands As ICollection(Of CriteriaOperator)) As IClauseNode Implements INodesFactory.CreateClause
            Dim clause = Model.CreateClauseNode()
            clause.Operation = type
            clause.FirstOperand = firstOperand
            For Each operand In additionalOperands
                clause.AdditionalOperands.Add(operand)
            Next
            Return clause
        End Function
    End Class

    Public NotInheritable Class FilterControlHelpers
        Private Sub New()
        End Sub

        ''' <summary>Pads with empty values or trims from the end to the count.</summary>
        Public Shared Sub ForceAdditionalParamsCount(operands As IList(Of CriteriaOperator), count As Integer)
            While operands.Count < count
                operands.Add(New OperandValue())
            End While
            While operands.Count > count
                operands.RemoveAt(operands.Count - 1)
            End While
        End Sub
    End Class

    Public Enum FilterColumnClauseClass
        Generic
    End Enum

    Public MustInherit Class FilterColumn
        Implements IBoundProperty

        Public MustOverride ReadOnly Property ColumnCaption As String
        Public MustOverride ReadOnly Property FieldName As String
        Public MustOverride ReadOnly Property ColumnType As Type
        Public MustOverride ReadOnly Property ColumnEditor As RepositoryItem
        Public MustOverride ReadOnly Property ClauseClass As FilterColumnClauseClass

        Public ReadOnly Property IsList As Boolean Implements IBoundProperty.IsList
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class UnboundFilterColumn
        Inherits FilterColumn

        Private ReadOnly _caption As String, _fieldName As String, _type As Type
        Private ReadOnly _editor As RepositoryItem, _clauseClass As FilterColumnClauseClass

        Public Sub New(caption As String, fieldName As String, type As Type, editor As RepositoryItem, clauseClass As FilterColumnClauseClass)
            _caption = caption
            _fieldName = fieldName
            _type = type
            _editor = editor
            _clauseClass = clauseClass
        End Sub

        Public Overrides ReadOnly Property ColumnCaption As String
            Get
                Return _caption
            End Get
        End Property

        Public Overrides ReadOnly Property FieldName As String
            Get
                Return _fieldName
            End Get
        End Property

        Public Overrides ReadOnly Property ColumnType As Type
            Get
                Return _type
            End Get
        End Property

        Public Overrides ReadOnly Property ColumnEditor As RepositoryItem
            Get
                Return _editor
            End Get
        End Property

        Public Overrides ReadOnly Property ClauseClass As FilterColumnClauseClass
            Get
                Return _clauseClass
            End Get
        End Property
    End Class

    Public Class FilterColumnCollection
        Inherits ObjectModel.Collection(Of FilterColumn)
        Implements IBoundPropertyCollection

        Public Function GetProperty(operand As OperandProperty) As IBoundProperty Implements IBoundPropertyCollection.GetProperty
            If operand Is Nothing Then Return Nothing
            Return Me.FirstOrDefault(Function(c) c.FieldName = operand.PropertyName)
        End Function
    End Class

    ''' <summary>Where an element of the tree is drawn.</summary>
    Public Class FilterLabelInfoTextViewInfo
        Friend Sub New(node As Node, elementIndex As Integer, text As String, bounds As Rectangle)
            Me.Node = node
            Me.ElementIndex = elementIndex
            Me.Text = text
            ItemBounds = bounds
        End Sub

        Public ReadOnly Property ItemBounds As Rectangle

        Public ReadOnly Property Bottom As Integer
            Get
                Return ItemBounds.Bottom
            End Get
        End Property

        Friend ReadOnly Property Node As Node
        Friend ReadOnly Property ElementIndex As Integer
        Friend ReadOnly Property Text As String
    End Class

    Public Enum FilterControlMenuType
        [Property]
        Clause
        Group
    End Enum

    Public Class PopupMenuShowingEventArgs
        Inherits EventArgs

        Public Sub New(menuType As FilterControlMenuType, menu As DXPopupMenu)
            Me.MenuType = menuType
            Me.Menu = menu
        End Sub

        Public ReadOnly Property MenuType As FilterControlMenuType
        Public ReadOnly Property Menu As DXPopupMenu
    End Class

End Namespace
