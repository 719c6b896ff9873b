' Stand-in for DevExpress.XtraEditors.FilterControl (with FilterChangedEventArgs and
' FilterChangedAction): a plain WinForms control that draws the filter tree as lines of text,
' opens the group menu and a value editor on a click (the control opens its own property and
' clause menus), and applies what the user picks. Written from the callers in
' src/EvvaLinXpress/Control, not from the real library.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors.Filtering

Namespace DevExpress.XtraEditors

    Public Enum FilterChangedAction
        RebuildWholeTree = 1
        AddNode
        RemoveNode
        FieldNameChange
        OperationChanged
        ValueChanged
    End Enum

    Public Class FilterChangedEventArgs
        Inherits EventArgs

        Public Sub New(action As FilterChangedAction, currentNode As Node)
            Me.Action = action
            Me.CurrentNode = currentNode
        End Sub

        Public ReadOnly Property Action As FilterChangedAction
        Public ReadOnly Property CurrentNode As Node
    End Class

    Public Class FilterControl
        Inherits Control

        Private ReadOnly _model As WinFilterTreeNodeModel
        Private ReadOnly _filterColumns As New FilterColumnCollection()
        Private _editor As Control

        Public Event FilterChanged As EventHandler(Of FilterChangedEventArgs)
        Public Event PopupMenuShowing(sender As Object, e As PopupMenuShowingEventArgs)

        Public Sub New()
            DoubleBuffered = True
            BackColor = SystemColors.Window
            _model = CreateModel()
        End Sub

        Protected Overridable Function CreateModel() As WinFilterTreeNodeModel
            Return New WinFilterTreeNodeModel(Me)
        End Function

        Public ReadOnly Property Model As WinFilterTreeNodeModel
            Get
                Return _model
            End Get
        End Property

        Public ReadOnly Property FilterColumns As FilterColumnCollection
            Get
                Return _filterColumns
            End Get
        End Property

        ''' <summary>
        ''' Always the shared default look and feel in this stub, so nothing set here stays with
        ''' this control alone. In DevExpress, each FilterControl holds its own look and feel
        ''' settings, which follow the default only while told to.
        ''' </summary>
        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return UserLookAndFeel.Default
            End Get
        End Property

        Public Property FocusInfo As FilterControlFocusInfo
            Get
                Return _model.FocusInfo
            End Get
            Set(value As FilterControlFocusInfo)
                _model.FocusInfo = value
                Invalidate()
            End Set
        End Property

        Public Property FilterCriteria As CriteriaOperator
            Get
                Return _model.ToCriteria(_model.RootNode)
            End Get
            Set(value As CriteriaOperator)
                _model.SetCriteria(value)
            End Set
        End Property

        Public Property FilterString As String
            Get
                Return _model.CriteriaToString(FilterCriteria)
            End Get
            Set(value As String)
                FilterCriteria = _model.CriteriaFromString(value)
            End Set
        End Property

        Protected Sub RaiseFilterChanged(e As FilterChangedEventArgs)
            RaiseEvent FilterChanged(Me, e)
        End Sub

        Friend Sub OnModelChanged(e As FilterChangedEventArgs)
            RefreshTreeAfterNodeChange()
            RaiseFilterChanged(e)
        End Sub

        Private Sub RefreshTreeAfterNodeChange()
            CloseEditor(False)
            Invalidate()
        End Sub

#Region "Layout and drawing"
        ''' <summary>One line per node, indented by depth; the elements side by side.</summary>
        Private Function LayoutItems() As List(Of FilterLabelInfoTextViewInfo)
            Dim items As New List(Of FilterLabelInfoTextViewInfo)
            Dim y = 4
            Dim walk As Action(Of Node, Integer) =
                Sub(node, depth)
                    Dim x = 4 + depth * 20
                    Dim height = Font.Height
                    Dim elements = node.GetElements()
                    For i = 0 To elements.Count - 1
                        Dim text = ElementText(elements(i))
                        Dim size = TextRenderer.MeasureText(text, Font)
                        items.Add(New FilterLabelInfoTextViewInfo(node, i, text, New Rectangle(x, y, size.Width, size.Height)))
                        x += size.Width + TextRenderer.MeasureText(If(elements(i).TextAfter, ""), Font).Width
                        height = Math.Max(height, size.Height)
                    Next
                    y += height + 4
                    Dim group = TryCast(node, GroupNode)
                    If group IsNot Nothing Then
                        For Each child As Node In group.SubNodes
                            walk(child, depth + 1)
                        Next
                    End If
                End Sub
            If _model.RootNode IsNot Nothing Then walk(_model.RootNode, 0)
            Return items
        End Function

        Private Shared Function ElementText(element As NodeEditableElement) As String
            Select Case element.ElementType
                Case ElementType.NodeAdd : Return "[+]"
                Case ElementType.NodeRemove : Return "[x]"
            End Select
            Return If(String.IsNullOrEmpty(element.Text), "<?>", element.Text)
        End Function

        ''' <summary>Where the focused element is drawn; never Nothing.</summary>
        Private ReadOnly Property FocusedItem As FilterLabelInfoTextViewInfo
            Get
                Dim focus = FocusInfo
                Dim items = LayoutItems()
                Dim found = items.FirstOrDefault(Function(i) focus IsNot Nothing AndAlso i.Node Is focus.Node AndAlso i.ElementIndex = focus.ElementIndex)
                If found Is Nothing Then found = items.FirstOrDefault(Function(i) focus IsNot Nothing AndAlso i.Node Is focus.Node)
                Return If(found, New FilterLabelInfoTextViewInfo(Nothing, 0, "", New Rectangle(4, 4, 0, Font.Height)))
            End Get
        End Property

        Private Function FocusedElement() As NodeEditableElement
            Dim focus = FocusInfo
            If focus Is Nothing OrElse focus.Node Is Nothing Then Return Nothing
            Dim elements = focus.Node.GetElements()
            Return If(focus.ElementIndex >= 0 AndAlso focus.ElementIndex < elements.Count, elements(focus.ElementIndex), Nothing)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim focus = FocusInfo
            For Each item In LayoutItems()
                Dim element = item.Node.GetElements()(item.ElementIndex)
                Dim color As Color
                Select Case element.ElementType
                    Case ElementType.Property : color = Color.Blue
                    Case ElementType.Operation : color = Color.Maroon
                    Case ElementType.Value : color = Color.DarkGreen
                    Case ElementType.Group : color = Color.Red
                    Case Else : color = Color.Gray
                End Select
                If focus IsNot Nothing AndAlso focus.Node Is item.Node AndAlso focus.ElementIndex = item.ElementIndex Then
                    e.Graphics.FillRectangle(SystemBrushes.Highlight, item.ItemBounds)
                    color = SystemColors.HighlightText
                End If
                TextRenderer.DrawText(e.Graphics, item.Text, Font, item.ItemBounds.Location, color)
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If e.Button <> MouseButtons.Left Then Return
            Dim hit = LayoutItems().FirstOrDefault(Function(i) i.ItemBounds.Contains(e.Location))
            If hit Is Nothing Then Return
            FocusInfo = New FilterControlFocusInfo(hit.Node, hit.ElementIndex)
            ShowElementMenu(hit.Node.GetElements()(hit.ElementIndex).ElementType)
        End Sub
#End Region

#Region "Menus"
        ''' <summary>Opens what the focused element offers: a menu, the value editor, or adds or
        ''' removes a node at once.</summary>
        Protected Overridable Sub ShowElementMenu(type As ElementType)
            Dim node = If(FocusInfo Is Nothing, Nothing, FocusInfo.Node)
            If node Is Nothing Then Return
            Dim menu As New DXPopupMenu()
            Dim menuType As FilterControlMenuType
            Select Case type
                Case ElementType.Group
                    For Each groupType As GroupType In [Enum].GetValues(GetType(GroupType))
                        menu.Items.Add(New DXMenuItem(_model.GetMenuStringByType(groupType), AddressOf OnGroupClick) With {.Tag = groupType})
                    Next
                    menu.Items.Add(New DXMenuItem("Add Condition", AddressOf OnGroupClick) With {.Tag = GroupMenuCommand.AddCondition})
                    menu.Items.Add(New DXMenuItem("Add Group", AddressOf OnGroupClick) With {.Tag = GroupMenuCommand.AddGroup})
                    If node.ParentNode IsNot Nothing Then menu.Items.Add(New DXMenuItem("Remove Group", AddressOf OnGroupClick) With {.Tag = GroupMenuCommand.Remove})
                    menuType = FilterControlMenuType.Group
                Case ElementType.Value
                    ShowEditor(TryCast(node, ClauseNode), FocusedElement())
                    Return
                Case Else
                    node.ApplyElement(FocusedElement(), Nothing)
                    RefreshTreeAfterNodeChange()
                    Return
            End Select
            RaiseEvent PopupMenuShowing(Me, New PopupMenuShowingEventArgs(menuType, menu))
            Dim item = FocusedItem
            MenuManagerHelper.ShowMenu(menu, LookAndFeel, Nothing, Me, New Point(item.ItemBounds.X, item.Bottom))
        End Sub

        ''' <summary>Sender: a DXMenuItem whose Tag is the FilterColumn.</summary>
        Private Sub OnPropertyClick(sender As Object, e As EventArgs)
            Dim column = TryCast(TryCast(sender, DXMenuItem)?.Tag, FilterColumn)
            Dim clause = TryCast(FocusInfo?.Node, ClauseNode)
            If column Is Nothing OrElse clause Is Nothing Then Return
            clause.ChangeFirstOperand(New OperandProperty(column.FieldName), FocusInfo.ElementIndex)
            RefreshTreeAfterNodeChange()
        End Sub

        ''' <summary>Sender: a DXMenuItem whose Tag is the operation (boxed ClauseType or Integer).</summary>
        Private Sub OnClauseClick(sender As Object, e As EventArgs)
            Dim node = FocusInfo?.Node
            If node Is Nothing Then Return
            Dim element = FocusedElement()
            If element Is Nothing OrElse element.ElementType <> ElementType.Operation Then
                element = node.GetElements().FirstOrDefault(Function(el) el.ElementType = ElementType.Operation)
            End If
            node.ApplyElement(element, DirectCast(sender, DXMenuItem).Tag)
            RefreshTreeAfterNodeChange()
        End Sub

        ''' <summary>Sender: a DXMenuItem whose Tag is a group type, a group command, or what a
        ''' derived group node takes (such as a KeyValuePair).</summary>
        Private Sub OnGroupClick(sender As Object, e As EventArgs)
            Dim node = FocusInfo?.Node
            If TypeOf node Is ClauseNode Then node = node.ParentNode
            If node Is Nothing Then Return
            Dim element = node.GetElements().FirstOrDefault(Function(el) el.ElementType = ElementType.Group)
            node.ApplyElement(element, DirectCast(sender, DXMenuItem).Tag)
            RefreshTreeAfterNodeChange()
        End Sub
#End Region

#Region "Value editor"
        ''' <summary>Edits a value with the column's repository item, over the element.</summary>
        Private Sub ShowEditor(clause As ClauseNode, element As NodeEditableElement)
            If clause Is Nothing OrElse element Is Nothing Then Return
            CloseEditor(False)
            Dim column = _model.FindColumn(clause.FirstOperand)
            Dim item = If(column?.ColumnEditor, New Repository.RepositoryItemTextEdit())
            Dim current = If(element.ValueIndex < clause.AdditionalOperands.Count, TryCast(clause.AdditionalOperands(element.ValueIndex), OperandValue)?.Value, Nothing)
            Dim editor = item.CreateEditor(current)
            Dim bounds = FocusedItem.ItemBounds
            editor.Location = bounds.Location
            editor.Width = Math.Max(120, bounds.Width)
            editor.Tag = New Object() {clause, element, item}
            AddHandler editor.KeyDown, Sub(s, k)
                                           If k.KeyCode = Keys.Enter Then CloseEditor(True)
                                           If k.KeyCode = Keys.Escape Then CloseEditor(False)
                                       End Sub
            AddHandler editor.Leave, Sub(s, a) CloseEditor(True)
            _editor = editor
            Controls.Add(editor)
            editor.Focus()
        End Sub

        Private Sub CloseEditor(apply As Boolean)
            Dim editor = _editor
            If editor Is Nothing Then Return
            _editor = Nothing
            Dim state = DirectCast(editor.Tag, Object())
            Controls.Remove(editor)
            If apply Then
                Dim item = DirectCast(state(2), Repository.RepositoryItem)
                DirectCast(state(0), ClauseNode).ApplyElement(DirectCast(state(1), NodeEditableElement), item.GetEditValue(editor))
            End If
            editor.Dispose()
        End Sub
#End Region

    End Class

End Namespace
