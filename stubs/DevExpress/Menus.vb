' Stand-in for the DevExpress menus, bars, tooltips and look-and-feel the search control uses:
' DevExpress.Utils.Menu (DXMenuItem, DXSubMenuItem, DXPopupMenu, MenuManagerHelper, ...),
' DevExpress.Utils (ImageCollection, ToolTipController, SuperToolTip, ...),
' DevExpress.LookAndFeel (UserLookAndFeel) and DevExpress.XtraBars (BarManager, PopupMenu,
' BarSubItem, BarButtonItem, ...). Menus show as WinForms ContextMenuStrips. Written from the
' callers in src/EvvaLinXpress/Control, not from the real library.

Namespace DevExpress.LookAndFeel

    ''' <summary>
    ''' Builds plain WinForms ContextMenuStrips from the menu and bar item trees, and shows hints
    ''' with a WinForms ToolTip on the active form, so no skin or look-and-feel affects how anything
    ''' is drawn, unlike DevExpress, which paints its menus and hints in the current skin.
    ''' </summary>
    Public Class UserLookAndFeel
        Public Shared ReadOnly Property [Default] As New UserLookAndFeel()
    End Class

End Namespace

Namespace DevExpress.Utils

    ''' <summary>Images kept for menus.</summary>
    Public Class ImageCollection
        Public ReadOnly Property Images As New List(Of Image)
    End Class

    Public Class ToolTipItem
        Public Property Text As String
    End Class

    Public Class SuperToolTip
        Public ReadOnly Property Items As New List(Of ToolTipItem)
    End Class

    Public Class ToolTipControlInfo
        ''' <summary>obj: the screen Point the hint shows at.</summary>
        Public Sub New(obj As Object, text As String)
            Me.Object = obj
            Me.Text = text
        End Sub

        Public ReadOnly Property [Object] As Object
        Public Property Text As String
        Public Property SuperTip As SuperToolTip
    End Class

    ''' <summary>Shows a hint on the active form.</summary>
    Public Class ToolTipController
        Private ReadOnly _toolTip As New ToolTip()
        Private _shownOn As IWin32Window

        Public Sub ShowHint(info As ToolTipControlInfo)
            HideHint()
            Dim form = System.Windows.Forms.Form.ActiveForm
            If info Is Nothing OrElse form Is Nothing Then Return
            Dim text = If(info.SuperTip Is Nothing, info.Text, String.Join(Environment.NewLine, info.SuperTip.Items.Select(Function(i) i.Text)))
            If String.IsNullOrEmpty(text) Then Return
            Dim at = If(TypeOf info.Object Is Point, form.PointToClient(CType(info.Object, Point)), Point.Empty)
            _toolTip.Show(text, form, at.X + 16, at.Y)
            _shownOn = form
        End Sub

        Public Sub HideHint()
            If _shownOn IsNot Nothing Then _toolTip.Hide(_shownOn)
            _shownOn = Nothing
        End Sub
    End Class

End Namespace

Namespace DevExpress.Utils.Menu

    Public Enum MenuViewType
        Menu
    End Enum

    Public Interface IDXMenuManager
    End Interface

    Public Interface IDXDropDownControl
        ''' <summary>Shows at a point of the control's client area.</summary>
        Sub Show(manager As IDXMenuManager, control As Control, pos As Point)
    End Interface

    Public Class SkinMenuManager
        Implements IDXMenuManager

        ''' <summary>
        ''' The look-and-feel argument is dropped and the manager paints nothing, whereas a
        ''' DevExpress SkinMenuManager draws menus in that look-and-feel's skin.
        ''' </summary>
        Public Sub New(lookAndFeel As LookAndFeel.UserLookAndFeel)
        End Sub
    End Class

    ''' <summary>A menu entry; a click calls the handler with the item as sender.</summary>
    Public Class DXMenuItem
        Private ReadOnly _click As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(caption As String, click As EventHandler)
            Me.Caption = caption
            _click = click
        End Sub

        Public Property Caption As String
        Public Property Tag As Object
        Public Property Image As Image

        Friend Overridable Function ToToolStripItem() As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(Caption, Image)
            If _click IsNot Nothing Then AddHandler item.Click, Sub(s, e) _click(Me, EventArgs.Empty)
            Return item
        End Function
    End Class

    Public Class DXMenuItemCollection
        Inherits ObjectModel.Collection(Of DXMenuItem)
    End Class

    Public Class DXSubMenuItem
        Inherits DXMenuItem

        Public Sub New(caption As String)
            MyBase.New(caption, Nothing)
        End Sub

        Public ReadOnly Property Items As New DXMenuItemCollection()

        Friend Overrides Function ToToolStripItem() As ToolStripMenuItem
            Dim item = MyBase.ToToolStripItem()
            For Each child In Items
                item.DropDownItems.Add(child.ToToolStripItem())
            Next
            Return item
        End Function
    End Class

    Public Class DXPopupMenu
        Inherits DXSubMenuItem
        Implements IDXDropDownControl

        Public Sub New()
            MyBase.New(String.Empty)
        End Sub

        Public Property MenuViewType As MenuViewType

        Public Sub Show(manager As IDXMenuManager, control As Control, pos As Point) Implements IDXDropDownControl.Show
            Dim strip As New ContextMenuStrip()
            For Each child In Items
                strip.Items.Add(child.ToToolStripItem())
            Next
            strip.Show(control, pos)
        End Sub
    End Class

    Public NotInheritable Class MenuManagerHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' lookAndFeel is ignored here, and DXPopupMenu.Show also ignores the manager it is handed,
        ''' so every menu comes up as an unskinned ContextMenuStrip.
        ''' </summary>
        Public Shared Sub ShowMenu(menu As DXPopupMenu, lookAndFeel As LookAndFeel.UserLookAndFeel, manager As IDXMenuManager, control As Control, pos As Point)
            menu.Show(manager, control, pos)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars

    ''' <summary>Owns the bar items; tells which link the pointer is over.</summary>
    Public Class BarManager
        ''' <summary>
        ''' Form is only stored and nothing attaches the manager to it, whereas the DevExpress
        ''' BarManager hooks into the form it is given.
        ''' </summary>
        Public Property Form As Control
        Public Event HighlightedLinkChanged(sender As Object, e As HighlightedLinkChangedEventArgs)

        Friend Sub OnHighlight(link As BarItemLink)
            RaiseEvent HighlightedLinkChanged(Me, New HighlightedLinkChangedEventArgs(link))
        End Sub
    End Class

    Public Class HighlightedLinkChangedEventArgs
        Inherits EventArgs

        Public Sub New(link As BarItemLink)
            Me.Link = link
        End Sub

        Public ReadOnly Property Link As BarItemLink
    End Class

    Public Class BarItemLink
        Friend Sub New(item As BarItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As BarItem

        Friend Function ToToolStripItem() As ToolStripMenuItem
            Dim entry As New ToolStripMenuItem(Item.Caption)
            AddHandler entry.MouseEnter, Sub(s, e) Item.Manager?.OnHighlight(Me)
            AddHandler entry.MouseLeave, Sub(s, e) Item.Manager?.OnHighlight(Nothing)
            Item.Fill(entry, Me)
            Return entry
        End Function
    End Class

    Public Class BarItemLinkCollection
        Inherits ObjectModel.Collection(Of BarItemLink)

        Public Overloads Function Add(item As BarItem) As BarItemLink
            Dim link As New BarItemLink(item)
            Add(link)
            Return link
        End Function
    End Class

    Public MustInherit Class BarItem
        Protected Sub New(manager As BarManager, caption As String)
            Me.Manager = manager
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Manager As BarManager
        Public Property Caption As String
        Public Property Tag As Object
        Public Property SuperTip As Utils.SuperToolTip

        Friend MustOverride Sub Fill(entry As ToolStripMenuItem, link As BarItemLink)
    End Class

    Public Class BarSubItem
        Inherits BarItem

        Public Sub New(manager As BarManager, caption As String)
            MyBase.New(manager, caption)
        End Sub

        Public ReadOnly Property ItemLinks As New BarItemLinkCollection()

        Public Function AddItem(item As BarItem) As BarItemLink
            Return ItemLinks.Add(item)
        End Function

        Friend Overrides Sub Fill(entry As ToolStripMenuItem, link As BarItemLink)
            For Each child In ItemLinks
                entry.DropDownItems.Add(child.ToToolStripItem())
            Next
        End Sub
    End Class

    Public Class ItemClickEventArgs
        Inherits EventArgs

        Public Sub New(item As BarItem, link As BarItemLink)
            Me.Item = item
            Me.Link = link
        End Sub

        Public ReadOnly Property Item As BarItem
        Public ReadOnly Property Link As BarItemLink
    End Class

    Public Class BarButtonItem
        Inherits BarItem

        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)

        Public Sub New(manager As BarManager, caption As String)
            MyBase.New(manager, caption)
        End Sub

        Friend Overrides Sub Fill(entry As ToolStripMenuItem, link As BarItemLink)
            AddHandler entry.Click, Sub(s, e) RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me, link))
        End Sub
    End Class

    ''' <summary>Shows its links at a screen point.</summary>
    Public Class PopupMenu
        Public Sub New(manager As BarManager)
            Me.Manager = manager
        End Sub

        Public ReadOnly Property Manager As BarManager
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection()

        Public Sub ShowPopup(screenPoint As Point)
            Dim strip As New ContextMenuStrip()
            For Each link In ItemLinks
                strip.Items.Add(link.ToToolStripItem())
            Next
            strip.Show(screenPoint)
        End Sub
    End Class

End Namespace
