Imports System.Reflection
Imports System.Windows.Forms
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Filtering
Imports VelbeNor.EvvaLinXpress.Control
Imports VelbeNor.Tests.Data
Imports Comparer = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum

Namespace SearchControlTests

    ''' <summary>
    ''' Works the search control in a shown Form as the user of a host screen would: a click on an
    ''' element opens the control's own menu, and a pick calls the handler the control gave that
    ''' item. A value goes in as its editor hands it over.
    ''' </summary>
    Friend NotInheritable Class SearchUi
        Private Sub New()
        End Sub

        Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

        Public Shared Function Open(targetType As Integer) As SearchControl
            Dim form As New Form With {.Width = 700, .Height = 300}
            Dim control As New SearchControl(TestDatabase.NewContext(), targetType) With {.Dock = DockStyle.Fill}
            form.Controls.Add(control)
            form.Show()
            Return control
        End Function

        Public Shared Sub Close(control As SearchControl)
            control.FindForm().Dispose()
        End Sub

        ''' <summary>A non-public member of the control or of its FilterControl base.</summary>
        Public Shared Function CallControl(control As SearchControl, name As String, ParamArray args As Object()) As Object
            Dim type As Type = GetType(SearchControl), method As MethodInfo = Nothing
            While method Is Nothing
                method = type.GetMethods(Flags Or BindingFlags.DeclaredOnly).FirstOrDefault(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
                type = type.BaseType
            End While
            Try
                Return method.Invoke(control, args)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try
        End Function

        Public Shared Function Root(control As SearchControl) As GroupNode
            Return DirectCast(control.Model.RootNode, GroupNode)
        End Function

        ''' <summary>Clicks an element of a node (0: field or group type; 1: operation or the group's "@+").</summary>
        Public Shared Sub ClickElement(control As SearchControl, node As Node, index As Integer, type As ElementType)
            control.FocusInfo = New FilterControlFocusInfo(node, index)
            CallControl(control, "ShowElementMenu", type)
        End Sub

        ''' <summary>The group's "@+": gives the new condition.</summary>
        Public Shared Function AddCondition(control As SearchControl, group As GroupNode) As ClauseNode
            ClickElement(control, group, 1, ElementType.NodeAdd)
            Return DirectCast(group.SubNodes.Last(), ClauseNode)
        End Function

        ''' <summary>Clicks a menu item: calls the handler the control gave it.</summary>
        Public Shared Sub Click(item As DXMenuItem)
            Dim handler = DirectCast(GetType(DXMenuItem).GetField("_click", Flags).GetValue(item), EventHandler)
            handler(item, EventArgs.Empty)
        End Sub

        ''' <summary>Clicks the clause's field and gives the property menu that opens.</summary>
        Public Shared Function PropertyMenu(control As SearchControl, clause As ClauseNode) As IEnumerable(Of BarButtonItem)
            ClickElement(control, clause, 0, ElementType.Property)
            Return Buttons(DirectCast(GetType(SearchControl).GetField("_propertiesPopUpMenu", Flags).GetValue(control), PopupMenu).ItemLinks)
        End Function

        Private Shared Function Buttons(links As BarItemLinkCollection) As IEnumerable(Of BarButtonItem)
            Return links.SelectMany(Function(l) If(TypeOf l.Item Is BarSubItem, Buttons(DirectCast(l.Item, BarSubItem).ItemLinks), {DirectCast(l.Item, BarButtonItem)}))
        End Function

        Public Shared Function ColumnKeys(buttons As IEnumerable(Of BarButtonItem)) As String()
            Return buttons.Select(Function(b) DirectCast(b.Tag, FilterColumn).FieldName).ToArray()
        End Function

        ''' <summary>Picks the column with that key in the clause's property menu.</summary>
        Public Shared Sub PickProperty(control As SearchControl, clause As ClauseNode, key As String)
            Dim button = PropertyMenu(control, clause).Single(Function(b) DirectCast(b.Tag, FilterColumn).FieldName = key)
            Dim handler = DirectCast(GetType(BarButtonItem).GetField("ItemClickEvent", Flags).GetValue(button), [Delegate])
            handler.DynamicInvoke(button, New ItemClickEventArgs(button, Nothing))
        End Sub

        ''' <summary>Clicks the clause's operation and gives the clause menu the control builds.</summary>
        Public Shared Function ClauseMenu(control As SearchControl, clause As ClauseNode) As DXPopupMenu
            control.FocusInfo = New FilterControlFocusInfo(clause, 1)
            Dim menu As New DXPopupMenu()
            CallControl(control, "BuildClauseMenu", menu)
            Return menu
        End Function

        Public Shared Function Captions(items As IEnumerable(Of DXMenuItem)) As String()
            Return items.Select(Function(i) i.Caption).ToArray()
        End Function

        Public Shared Function Text(comparer As Comparer) As String
            Return EvvaLinObjectModelInformation.GetDataTypeComparersText(comparer)
        End Function

        Public Shared Sub PickOperation(control As SearchControl, clause As ClauseNode, comparer As Comparer)
            Click(ClauseMenu(control, clause).Items.Single(Function(i) i.Caption = Text(comparer)))
        End Sub

        Public Shared Sub EnterValue(clause As ClauseNode, value As Object)
            clause.AdditionalOperands(0) = New OperandValue(value)
        End Sub

        ''' <summary>The entry with that text in the column's combo.</summary>
        Public Shared Function ComboEntry(control As SearchControl, key As String, entry As String) As Object
            Return ComboEntries(control, key).Single(Function(i) i.ToString() = entry)
        End Function

        Public Shared Function ComboEntries(control As SearchControl, key As String) As Object()
            Dim column = control.FilterColumns.Cast(Of FilterColumn)().Single(Function(c) c.FieldName = key)
            Return DirectCast(column.ColumnEditor, DevExpress.XtraEditors.Repository.RepositoryItemComboBox).Items.Cast(Of Object)().ToArray()
        End Function

        ''' <summary>Clicks the group's type and gives the group menu that opens.</summary>
        Public Shared Function GroupMenu(control As SearchControl, group As GroupNode) As DXPopupMenu
            Dim shown As DXPopupMenu = Nothing
            Dim capture As FilterControl.PopupMenuShowingEventHandler = Sub(sender, e) shown = e.Menu
            AddHandler control.PopupMenuShowing, capture
            ClickElement(control, group, 0, ElementType.Group)
            RemoveHandler control.PopupMenuShowing, capture
            Return shown
        End Function

        ''' <summary>Picks a group menu entry through its sub menus, e.g. ("Or"), ("Add Group"),
        ''' ("Collection Matches", "Drives"); gives the group's last sub node.</summary>
        Public Shared Function PickGroupMenu(control As SearchControl, group As GroupNode, ParamArray path As String()) As Node
            Dim items As IEnumerable(Of DXMenuItem) = GroupMenu(control, group).Items
            Dim item As DXMenuItem = Nothing
            For Each caption In path
                item = items.Single(Function(i) i.Caption = caption)
                items = TryCast(item, DXSubMenuItem)?.Items
            Next
            Click(item)
            Return DirectCast(group.SubNodes.LastOrDefault(), Node)
        End Function

        ''' <summary>Right-clicks the control; gives the entries of the menu that opens (found in the
        ''' list Mono's ToolStripManager keeps of every ToolStrip).</summary>
        Public Shared Function RightClick(control As SearchControl) As ToolStripItem()
            Dim strips = DirectCast(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), List(Of WeakReference))
            Dim before = strips.Count
            CallControl(control, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0))
            Dim shown = strips.Skip(before).Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Single(Function(m) m IsNot Nothing AndAlso m.Visible)
            Return shown.Items.Cast(Of ToolStripItem)().ToArray()
        End Function

        ''' <summary>The ids (first column) of the rows the control's SQL gives, sorted.</summary>
        Public Shared Function Run(control As SearchControl) As Integer()
            Return TestDatabase.Sql.RetrieveDataSet(control.GetSQL()).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))).OrderBy(Function(i) i).ToArray()
        End Function

        ''' <summary>A computer of this test: name, OS text, memory in MB.</summary>
        Public Shared Function NewComputer(name As String, os As String, Optional memoryMb As Integer = 0) As Integer
            Return TestDatabase.Sql.ExecuteInsertGetIdentifier($"INSERT INTO Computers (Name, OS, TotalMemory) VALUES ('{name}', '{os}', {memoryMb})")
        End Function
    End Class

    ''' <summary>WinForms under Mono: the control's tests run one at a time, on one thread each.</summary>
    <CollectionDefinition("SearchControl", DisableParallelization:=True)>
    Public Class SearchControlCollection
    End Class

End Namespace
