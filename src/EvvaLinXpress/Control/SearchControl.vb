' Extends the DevExpress FilterControl into a search builder whose properties come from an
' object-model lookup loaded per target type (Computer, NetworkDevice, Contact or MobileDevice)
' through a ManagedSqlContext. LoadCriticalData fills _objectLookup and turns each entry into an
' unbound filter column, with an editor chosen by GetRepoItemForType that may pull drop-down
' values into _lookupCache. Property, clause and group menus are rebuilt on demand from those
' columns. Their clicks are routed back into the base control's non-public handlers by reflection.
' The resulting CriteriaOperator tree is converted into an AbstractSearch node tree for SQL and
' XML output. XML is turned back into criteria by mirror-image methods, so a change to one
' conversion direction needs a matching change in the other.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraBars
Imports System.Xml
Imports System.Text.RegularExpressions
Imports TypeEnum = VelbeNor.Enums.AbstractSearchTargets

Namespace EvvaLinXpress.Control
    ''' <summary>
    ''' The model is replaced in CreateModel with a CustomFilterTreeNodeModel, and FilterCriteria,
    ''' FilterString and the clause-node casts all depend on that model. TargetType must be one of
    ''' the four values IsValidTargetType accepts before lookups or menus can be built.
    ''' </summary>
    Public Class SearchControl
        Inherits FilterControl

#Region "Declarations"

        ''' <summary>
        ''' Holds the most recent properties popup built by BuildPopupMenu; ShowElementMenu rebuilds
        ''' it before every show, and RefreshData sets it back to Nothing.
        ''' </summary>
        Private _propertiesPopUpMenu As PopupMenu = Nothing
        Private _imageCollection As DevExpress.Utils.ImageCollection = New ImageCollection
        ''' <summary>
        ''' Source of the object-model lookups, the MYSQL: drop-down queries and the SQL conversion
        ''' used by GetSQL and GetSQLInformationHolder.
        ''' </summary>
        Private _sqlContext As ManagedSqlContext
        ''' <summary>
        ''' Maps a key to model information for the current target type; LoadCriticalData replaces
        ''' the whole dictionary, so menus, editors and conversions all read the lookup of whichever
        ''' target type was loaded last.
        ''' </summary>
        Private _objectLookup As New Dictionary(Of String, EvvaLinObjectModelInformation)
        Private _roles As List(Of String) = Nothing
        ''' <summary>
        ''' Drop-down values per ObjectModelKey, filled lazily by EnsureCacheIsUpdated; entries stay
        ''' until RefreshData swaps in an empty dictionary, and changing target type does not clear
        ''' it.
        ''' </summary>
        Private _lookupCache As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))

        ''' <summary>
        ''' Extra right-click entries added by the host through AddEntryToContextMenu; they are
        ''' appended after Refresh every time the context menu opens.
        ''' </summary>
        Private _contextMenuItems As List(Of DXMenuItem) = New List(Of DXMenuItem)

#Region "Context Menu Items"
        ''' <summary>
        ''' Top-level captions of the properties popup; BuildBarButtonSubMenu lists only columns
        ''' whose field name begins with the caption followed by a dot.
        ''' </summary>
        Private Const computerConst As String = "Computer"
        Private Const netDevConst As String = "NetworkDevice"
        Private Const contactConst As String = "Contact"
        Private Const mobileDeviceConst As String = "MobileDevice"
        ''' <summary>
        ''' Caption of the submenu that OnPopUpMenuShowing inserts at the top of every group menu.
        ''' </summary>
        Private Const collectionMatchConst As String = "Collection Matches"
        Private Const refreshConst As String = "Refresh"
        ''' <summary>
        ''' Text stored in both DataKey and DataValue of a search node when a criteria value is null
        ''' or absent.
        ''' </summary>
        Private Const nullText As String = "NULL"
        ''' <summary>
        ''' Prefix marking a fixed, non-editable lookup list; IsDataLookupStringFixed and
        ''' AddLookupToCache test the same "F" literal directly.
        ''' </summary>
        Private Const fixedLookupStringCharacter As String = "F"
#End Region

#End Region

#Region "Properties"
        ''' <summary>
        ''' Set to False once the constructor has loaded the lookups and filter columns.
        ''' </summary>
        Private isFirstload As Boolean = True

        ''' <summary>
        ''' Hides the base FilterCriteria so reads and writes go to the CustomFilterTreeNodeModel
        ''' created in CreateModel; GetSQL, GetXML and LoadXML all work through this property.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Shadows Property FilterCriteria As CriteriaOperator
            Get
                Return TryCast(Model, CustomFilterTreeNodeModel).FilterCriteria
            End Get
            Set
                TryCast(Model, CustomFilterTreeNodeModel).FilterCriteria = Value
            End Set
        End Property

        ''' <summary>
        ''' Same redirection for the string form of the filter; ClearSearch empties the filter by
        ''' assigning an empty string here.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Shadows Property FilterString As String
            Get
                Return TryCast(Model, CustomFilterTreeNodeModel).FilterString
            End Get
            Set
                TryCast(Model, CustomFilterTreeNodeModel).FilterString = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the dictionary object itself. A caller that keeps it across LoadCriticalData
        ''' holds the old dictionary, which the reload clears before assigning a new one.
        ''' </summary>
        Friend ReadOnly Property ObjectLookup As Dictionary(Of String, EvvaLinObjectModelInformation)
            Get
                Return _objectLookup
            End Get
        End Property

        Private _targetType As Integer
        ''' <summary>
        ''' Setting the target type clears the current filter first, because properties of one
        ''' target type are not in another's lookup. The setter does not reload lookups, so
        ''' UpdateTargetType calls LoadCriticalData afterwards.
        ''' </summary>
        Private Property TargetType As Integer
            Get
                Return _targetType
            End Get
            Set(value As Integer)
                ClearSearch()
                _targetType = value
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Falls back to Computer for 0 or an unsupported value. The context is stored before the
        ''' TargetType assignment because LoadCriticalData reads both. Construction loads the
        ''' lookups and filter columns at once, which queries the database through the repositories.
        ''' </summary>
        Public Sub New(sqlContext As ManagedSqlContext, Optional tType As Integer = 0)

            If (tType = 0 OrElse Not IsValidTargetType(tType)) Then
                tType = TypeEnum.Computer
            End If

            _sqlContext = sqlContext
            TargetType = tType

            ' isFirstload is an instance field initialised to True, so this block runs during
            ' construction and then marks the instance as loaded.
            If (isFirstload = True) Then
                LoadCriticalData()
                RegisterCustomFunctions()
                isFirstload = False
            End If
        End Sub

        Private Sub RegisterCustomFunctions()

        End Sub

        Private Sub UnregisterCustomFunctions()

        End Sub
#End Region

#Region "Click Events" 'Routes click events as needed

        ''' <summary>
        ''' Right-click builds a fresh menu each time, with Refresh first and then the host's
        ''' entries in the order they were added. It is shown at the click point in control
        ''' coordinates using the default look and feel.
        ''' </summary>
        Private Sub SearchControl_Click(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
            If (e.Button = MouseButtons.Right) Then
                Dim contextMenu As DXPopupMenu = New DXPopupMenu() With {.MenuViewType = MenuViewType.Menu}
                Dim refreshItem As New DXMenuItem(refreshConst, AddressOf Me.RefreshData)
                contextMenu.Items.Add(refreshItem)

                For Each item As DXMenuItem In _contextMenuItems
                    contextMenu.Items.Add(item)
                Next

                CType(contextMenu, IDXDropDownControl).Show(New SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default), Me, e.Location)
            End If
        End Sub

        Private Sub SearchControl_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
            UnregisterCustomFunctions()
        End Sub


        ''' <summary>
        ''' Only group-node menus get the collection submenu, inserted at index 0 so it sits above
        ''' the base control's own items.
        ''' </summary>
        Private Sub OnPopUpMenuShowing(ByVal sender As Object, ByVal e As PopupMenuShowingEventArgs) Handles MyBase.PopupMenuShowing
            If (e.MenuType = FilterControlMenuType.Group) Then
                e.Menu.Items.Insert(0, BuildCollectionMenu())
            End If
        End Sub

        ''' <summary>
        ''' Replaces the base property and clause menus with ones built from the object-model
        ''' lookup; field-name and all other element menus stay with the base control.
        ''' </summary>
        Protected Overrides Sub ShowElementMenu(ByVal type As ElementType)

            If (type = ElementType.Property) Then
                BuildPopupMenu()
                'Workaround to show properties menu for desired property
                Dim focusedItemInfo As FilterLabelInfoTextViewInfo = CType(GetType(FilterControl).GetProperty("FocusedItem", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Me, Nothing), FilterLabelInfoTextViewInfo)
                ' FocusedItem is a non-public FilterControl member read by reflection. The popup
                ' is anchored at the label's left edge and bottom, converted to screen coordinates
                ' because PopupMenu.ShowPopup takes a screen point.
                Dim locationPoint As Point = New Point(focusedItemInfo.ItemBounds.X, focusedItemInfo.Bottom)
                Dim screenLocation As Point = Me.PointToScreen(locationPoint)
                _propertiesPopUpMenu.ShowPopup(screenLocation)
            ElseIf (type = ElementType.Clause) Then
                ShowClauseMenu()

            ElseIf (type = ElementType.FieldName) Then

                MyBase.ShowElementMenu(type)

            Else
                MyBase.ShowElementMenu(type)
            End If
        End Sub

        Dim _barManager As BarManager
        Dim myTooltipController As DevExpress.Utils.ToolTipController

        ''' <summary>
        ''' Shows the hovered bar item's SuperTip, built from the lookup Description in
        ''' BuildBarMenuSubMenus, at the current mouse position; a link without an item or without a
        ''' SuperTip hides the hint. The controller is created together with the BarManager that
        ''' raises this event.
        ''' </summary>
        Private Sub BarManager1_HighlightedLinkChanged(ByVal sender As Object, e As DevExpress.XtraBars.HighlightedLinkChangedEventArgs)
            If (Not e.Link Is Nothing) Then
                If Not e.Link.Item Is Nothing Then
                    Dim ti As ToolTipControlInfo = Nothing
                    Dim stt As SuperToolTip = e.Link.Item.SuperTip
                    If Not stt Is Nothing Then
                        Try
                            ti = New ToolTipControlInfo(MousePosition, "")
                            ti.SuperTip = stt
                        Catch ex As Exception
                        Finally
                            myTooltipController.ShowHint(ti)
                        End Try
                    Else
                        myTooltipController.HideHint()
                    End If
                Else
                    myTooltipController.HideHint()
                End If
            Else
                myTooltipController.HideHint()
            End If
        End Sub

        Private Sub BuildPopupMenu()
            ' One BarManager and tooltip controller are created on first use and reused. The
            ' control must already be on a form, because _barManager.Form is taken from FindForm here.
            If (_barManager Is Nothing) Then
                _barManager = New BarManager
                AddHandler _barManager.HighlightedLinkChanged, AddressOf BarManager1_HighlightedLinkChanged
                _barManager.Form = Me.FindForm
                myTooltipController = New ToolTipController
            End If

            ' A new PopupMenu is built on every property click, so its contents follow the current
            ' FilterColumns and the focused group; only the BarManager is reused.
            Dim popupMenu As PopupMenu = New PopupMenu(_barManager)

            ' Exactly one top-level submenu is created, captioned with the target type name;
            ' BuildBarButtonSubMenu compares that caption to each column's field-name prefix.
            Select Case TargetType
                Case TypeEnum.Computer
                    Dim top As New DevExpress.XtraBars.BarSubItem(_barManager, computerConst)
                    popupMenu.ItemLinks.Add(top)
                    BuildBarButtonSubMenu(top, MyBase.FilterColumns)
                Case TypeEnum.NetworkDevice
                    Dim top As New DevExpress.XtraBars.BarSubItem(_barManager, netDevConst)
                    popupMenu.ItemLinks.Add(top)
                    BuildBarButtonSubMenu(top, MyBase.FilterColumns)
                Case TypeEnum.Contact
                    Dim top As New DevExpress.XtraBars.BarSubItem(_barManager, contactConst)
                    popupMenu.ItemLinks.Add(top)
                    BuildBarButtonSubMenu(top, MyBase.FilterColumns)
                Case TypeEnum.MobileDevice
                    Dim top As New DevExpress.XtraBars.BarSubItem(_barManager, mobileDeviceConst)
                    popupMenu.ItemLinks.Add(top)
                    BuildBarButtonSubMenu(top, MyBase.FilterColumns)
            End Select
            _propertiesPopUpMenu = popupMenu
        End Sub

        ''' <summary>
        ''' Menu-item counterpart of BuildBarButtonSubMenu for DXSubMenuItem trees. It applies the
        ''' same caption prefix test, but inside a collection group it compares only the second path
        ''' segment with the group's menu string instead of calling IsGroupHierarchyMatch.
        ''' </summary>
        Private Sub BuildSubMenu(ByVal dxSubMenuItem As DXSubMenuItem,
                                 ByVal cols As FilterColumnCollection)
            'For each column in the collection, determine if it's an appropriate context to display
            Dim menu As String = dxSubMenuItem.Caption

            For Each col As FilterColumn In cols
                Dim fullHeirarchy As List(Of String) = GetFieldHierarchy(col.ColumnCaption, col.FieldName)

                If GetFirstSubString(col.FieldName) = menu Then
                    'Pull the focussed Group Node to check for the type to match against the property heirarchy from the field
                    Dim focusedGroupNode As GroupNode = TryCast(FocusInfo.Node.ParentNode, GroupNode)
                    If IsPropertyFilterNeeded(focusedGroupNode) Then
                        If fullHeirarchy(1) = GroupTypeEnumHelper.GetMenuStringByGroupType(focusedGroupNode.NodeType) Then
                            BuildSubMenus(dxSubMenuItem, fullHeirarchy.GetRange(1, fullHeirarchy.Count - 1), col)
                        End If
                    Else
                        BuildSubMenus(dxSubMenuItem, fullHeirarchy.GetRange(1, fullHeirarchy.Count - 1), col)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the index of the first link whose item caption equals the given caption, or -1.
        ''' Reusing an existing submenu this way lets columns that share a path prefix share one
        ''' submenu.
        ''' </summary>
        Private Function GetBarMenuSubMenuIndex(dXMenuItemCollection As DevExpress.XtraBars.BarItemLinkCollection,
                                                newSubMenuCaption As String) As Integer
            For i As Integer = 0 To dXMenuItemCollection.Count - 1

                If dXMenuItemCollection(i).Item.Caption = newSubMenuCaption Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Walks the path one segment per call: every segment but the last becomes a BarSubItem,
        ''' reused when a sibling with that caption exists, and the last becomes a button. Example:
        ''' ["Drives", "Size"] finds or adds a Drives submenu, recurses with ["Size"] and adds a
        ''' Size button tagged with the column. An empty path or a Nothing menu throws
        ''' ArgumentException.
        ''' </summary>
        Private Sub BuildBarMenuSubMenus(ByRef subMenuitem As DevExpress.XtraBars.BarSubItem,
                                      ByVal s As List(Of String),
                                      ByVal col As FilterColumn)

            If subMenuitem Is Nothing OrElse s.Count = 0 Then
                Throw New ArgumentException("BuildSubMenuArguments are invalid")
            End If

            If s.Count > 1 Then
                'Add submenu and pass menu to be appended to
                Dim subMenuindex As Integer = GetBarMenuSubMenuIndex(subMenuitem.ItemLinks, s(0))
                Dim tempItem As DevExpress.XtraBars.BarSubItem

                If subMenuindex = -1 Then 'Does not exist yet
                    tempItem = New DevExpress.XtraBars.BarSubItem(_barManager, s(0))
                    subMenuitem.AddItem(tempItem)
                Else
                    ' TryCast gives Nothing when the matching caption belongs to a button rather
                    ' than a submenu, which raises the exception below.
                    tempItem = TryCast(subMenuitem.ItemLinks(subMenuindex).Item, DevExpress.XtraBars.BarSubItem)
                    If tempItem Is Nothing Then
                        Throw New Exception("Could not find existing sub menu in list")
                    End If
                End If
                BuildBarMenuSubMenus(tempItem, s.GetRange(1, s.Count - 1), col)
            ElseIf s.Count = 1 Then
                'Add button to sub-menu and add finally the click event
                Dim toolTipInfo As ToolTipItem = New ToolTipItem
                Dim dxBarButton As DevExpress.XtraBars.BarButtonItem = New DevExpress.XtraBars.BarButtonItem(_barManager, s(0))
                ' The column in Tag is what OnCustomBarPropertyClick later passes on to the base
                ' property handler.
                dxBarButton.Tag = col
                AddHandler dxBarButton.ItemClick, AddressOf OnCustomBarPropertyClick
                dxBarButton.Tag = col

                'Find the tooltip, if available
                toolTipInfo.Text = ""
                ' Linear search by ObjectModelKey rather than by dictionary key; when no entry
                ' matches, the tooltip keeps its empty text.
                For Each v In _objectLookup.Keys
                    If _objectLookup(v).ObjectModelKey = col.FieldName Then
                        toolTipInfo.Text = _objectLookup(v).Description
                        Exit For
                    End If
                Next

                dxBarButton.SuperTip = New DevExpress.Utils.SuperToolTip
                dxBarButton.SuperTip.Items.Add(toolTipInfo)

                subMenuitem.AddItem(dxBarButton)
            End If
        End Sub

        ''' <summary>
        ''' Compares each dot-separated segment of testValue with the hierarchy starting at index 1,
        ''' since index 0 is the top-level type caption. Example: hierarchy ["Computer", "Drives",
        ''' "Size"] with testValue "Drives" compares Drives to Drives and returns True, while
        ''' "Services" returns False at the first segment.
        ''' </summary>
        Private Function IsGroupHierarchyMatch(hierarchy As List(Of String), testValue As String) As Boolean
            Dim index As Integer = 1
            For Each s As String In testValue.Split(".")
                If hierarchy.Count <= index - 1 Then Return False 'Does this node have enough values to test against?
                If hierarchy(index) <> s Then Return False  'Does the node value match the test value?
                index += 1
            Next

            Return True
        End Function

        ''' <summary>
        ''' Creates the sub menu items
        ''' </summary>
        ''' <param name="dxSubMenuItem"></param>
        ''' <param name="cols"></param>
        Private Sub BuildBarButtonSubMenu(ByVal dxSubMenuItem As DevExpress.XtraBars.BarSubItem,
                                      ByVal cols As FilterColumnCollection)
            'For each column in the collection, determine if it's an appropreate context to display
            Dim menu As String = dxSubMenuItem.Caption

            ' Only field names whose text before the first dot equals the top caption are
            ' considered; a field name with no dot yields an empty prefix and is skipped. Inside a
            ' collection group the column must also sit under that group's menu string. In And/Or
            ' groups, or with no group, every matching column is listed.
            For Each col As FilterColumn In cols
                Dim fullHeirarchy As List(Of String) = GetFieldHierarchy(col.ColumnCaption, col.FieldName)

                If GetFirstSubString(col.FieldName) = menu Then
                    'Pull the focussed Group Node to check for the type to match against the property heirarchy from the field
                    Dim focusedGroupNode As GroupNode = TryCast(FocusInfo.Node.ParentNode, GroupNode)
                    If IsPropertyFilterNeeded(focusedGroupNode) Then
                        If IsGroupHierarchyMatch(fullHeirarchy, GroupTypeEnumHelper.GetMenuStringByGroupType(focusedGroupNode.NodeType)) Then
                            ' The first hierarchy segment is the top-level caption already
                            ' represented by dxSubMenuItem, so it is dropped before building
                            ' submenus.
                            BuildBarMenuSubMenus(dxSubMenuItem, fullHeirarchy.GetRange(1, fullHeirarchy.Count - 1), col)
                        End If
                    Else
                        BuildBarMenuSubMenus(dxSubMenuItem, fullHeirarchy.GetRange(1, fullHeirarchy.Count - 1), col)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Creates the sub menu items
        ''' </summary>
        ''' <param name="subMenuitem">Submenu to have items added to</param>
        ''' <param name="s">String list of values to be appended to submenu in order</param>
        ''' <param name="col">The FilterColumn that will be base of the button being constructed</param>
        Private Sub BuildSubMenus(ByRef subMenuitem As DXSubMenuItem,
                                  ByVal s As List(Of String),
                                  ByVal col As FilterColumn)

            If subMenuitem Is Nothing OrElse s.Count = 0 Then
                Throw New ArgumentException("BuildSubMenuArguments are invalid")
            End If

            ' Same recursion as BuildBarMenuSubMenus but over DXSubMenuItem items; leaf items call
            ' OnCustomPropertyClick with the column in Tag.
            If s.Count > 1 Then

                'Add submenu and pass menu to be appended to
                Dim subMenuindex As Integer = GetSubMenuIndex(subMenuitem.Items, s(0))
                Dim tempItem As DXSubMenuItem

                If subMenuindex = -1 Then 'Does not exist yet
                    tempItem = New DXSubMenuItem(s(0))
                    subMenuitem.Items.Add(tempItem)
                Else
                    tempItem = CType(subMenuitem.Items(subMenuindex), DXSubMenuItem)
                    If tempItem Is Nothing Then
                        Throw New Exception("Could not find existing sub menu in list")
                    End If
                End If

                BuildSubMenus(tempItem, s.GetRange(1, s.Count - 1), col)
            ElseIf s.Count = 1 Then
                'Add button to sub-menu and add finally the click event
                Dim dxMenuItem As DevExpress.Utils.Menu.DXMenuItem = New DXMenuItem(s(0), AddressOf OnCustomPropertyClick) With {.Tag = col}
                subMenuitem.Items.Add(dxMenuItem)
            End If
        End Sub

        ''' <summary>
        ''' Find an existing submenu for items to be iteratively appended
        ''' </summary>
        ''' <param name="dXMenuItemCollection">The submenu to be searched</param>
        ''' <param name="newSubMenuCaption">The caption to be searched for</param>
        ''' <returns>Integer -1 if nothing is found; Integer is the index if it is found</returns>
        Private Function GetSubMenuIndex(ByVal dXMenuItemCollection As DXMenuItemCollection,
                                         ByVal newSubMenuCaption As String) As Integer
            For i As Integer = 0 To dXMenuItemCollection.Count - 1

                If dXMenuItemCollection(i).Caption = newSubMenuCaption Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the full property heirarchy
        ''' </summary>
        ''' <param name="columnCaption">The field caption to be parsed</param>
        ''' <param name="fieldName">The field name to be parsed</param>
        ''' <returns>List(Of String) in chronological order</returns>
        Private Function GetFieldHierarchy(ByVal columnCaption As String,
                                           ByVal fieldName As String) As List(Of String)
            Dim result As List(Of String) = New List(Of String)
            Dim fieldHeirarchyStart As Integer = fieldName.Split(".").Length 'With the fieldName the type is not part of the string; 1 based

            Dim columnHeirarchy As List(Of String) = New List(Of String)
            columnHeirarchy.AddRange(columnCaption.Split("."))

            ' When the caption has more segments than the field name plus one, the first
            ' fieldHeirarchyStart caption segments are kept and the rest are joined back into one
            ' label, so dots inside a display name create no extra submenus. Example: field
            ' "Drives.Size" gives 2; caption "Computer.Drives.Size.In.GB" has 5 segments, 5 > 3,
            ' giving ["Computer", "Drives", "Size.In.GB"].
            If columnHeirarchy.Count > fieldHeirarchyStart + 1 Then
                For i As Integer = 0 To fieldHeirarchyStart - 1
                    result.Add(columnHeirarchy(i))
                Next
                result.Add(String.Join(".", columnHeirarchy.GetRange(fieldHeirarchyStart, columnHeirarchy.Count - fieldHeirarchyStart)))
            Else
                ' Otherwise the caption is split on dots. The pattern also matches zero characters
                ' at each dot and at the end, so those empty matches are dropped:
                ' "Computer.Drives.Size" gives ["Computer", "Drives", "Size"], and consecutive
                ' dots add no empty segments.
                For Each match As Match In Regex.Matches(columnCaption, "[^\.]*", RegexOptions.CultureInvariant)
                    If Not String.IsNullOrEmpty(match.Value) Then
                        result.Add(match.Value)
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns the first word in the string
        ''' </summary>
        ''' <param name="s">The string to be searched</param>
        ''' <returns>String from the beginning of the string to the first "." character or end of string</returns>
        Private Function GetFirstSubString(ByVal s As String) As String
            ' Lazy match up to, but not including, the first dot: "Computer.Name" gives "Computer"
            ' and "A.B.C" gives "A". With no dot the match fails and Value is the empty string.
            Dim re As String = "^(.*?)(?=\.)"
            Dim result = Regex.Match(s, re)

            Return result.Value
        End Function

        ''' <summary>
        ''' Chooses the editor for one column. A non-empty DataLookup gives a combo box filled from
        ''' _lookupCache, read-only when the lookup string starts with F. Otherwise the editor
        ''' follows DataType, with a float spin editor for numbers to match the Decimal type from
        ''' ConvertDataTypeToSystemType. A Nothing argument gets a plain text editor.
        ''' </summary>
        Private Function GetRepoItemForType(lmoi As EvvaLinObjectModelInformation) As RepositoryItem
            Dim rit As RepositoryItem = New RepositoryItemTextEdit

            If lmoi Is Nothing Then Return rit

            Dim lookupString As String = lmoi.DataLookup

            ' Any exception while loading or building the lookup list is swallowed. A failing
            ' lookup query or malformed KVP string therefore leaves the column with the data-type
            ' editor rather than stopping LoadCriticalData.
            Try
                If Not String.IsNullOrEmpty(lookupString) AndAlso lookupString.Length > 0 Then
                    EnsureCacheIsUpdated(lmoi)

                    Dim data As List(Of KeyValuePair(Of String, String)) = _lookupCache(lmoi.ObjectModelKey)
                    Dim kvpitem As RepositoryItemComboBox = New RepositoryItemComboBox
                    Dim lookupItem As RepositoryItemLookUpEdit = New RepositoryItemLookUpEdit

                    For Each kvp In data
                        ' Items are KeyValueData pairs; a value picked here becomes the right
                        ' operand that ConvertBinaryOperatorToSearchNode splits into DataKey and
                        ' DataValue.
                        kvpitem.Items.Add(New KeyValueData(kvp.Key, kvp.Value))
                    Next

                    ' Fixed lists disable typing so only listed values can be chosen; other lists
                    ' keep a standard editor that also accepts typed text.
                    If IsDataLookupStringFixed(lookupString) Then
                        kvpitem.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
                        ' When this flag is True the filter control resets the style to Standard,
                        ' so turning it off keeps the text editor disabled inside the filter.
                        kvpitem.ResetTextEditStyleToStandardInFilterControl = False
                    Else
                        kvpitem.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.Standard
                    End If

                    lookupItem.DataSource = data
                    lookupItem.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor

                    lookupItem.NullText = String.Empty
                    lookupItem.Columns.Add(New DevExpress.XtraEditors.Controls.LookUpColumnInfo("Value"))
                    lookupItem.ValueMember = "Key"
                    lookupItem.DisplayMember = "Value"

                    Return kvpitem
                End If
            Catch ex As Exception

            End Try

            Select Case lmoi.DataType
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeAssigned
                    rit = New RepositoryItemTextEdit
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                    rit = New RepositoryItemCheckEdit
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeDate
                    rit = New RepositoryItemDateEdit
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality
                    rit = New RepositoryItemTextEdit
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber
                    rit = New RepositoryItemSpinEdit With {.IsFloatValue = True}
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeRole
                    rit = New RepositoryItemTextEdit
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                    rit = New RepositoryItemTextEdit
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion
                    rit = New RepositoryItemTextEdit
                Case Else
                    ' A DataType outside the listed values throws here, after the Try block, so
                    ' the exception propagates out of LoadCriticalData.
                    Throw New UnknownObjectException("Unknown property datatype: {0}", lmoi.DataType.ToString())
            End Select

            Return rit
        End Function

        ''' <summary>
        ''' Forwards a property-menu click to FilterControl's non-public OnPropertyClick by
        ''' reflection, with the DXMenuItem, whose Tag holds the FilterColumn, as sender.
        ''' Exceptions, including a method not being found, are swallowed, so a failed forward
        ''' produces no error.
        ''' </summary>
        Private Sub OnCustomPropertyClick(ByVal sender As Object, ByVal e As EventArgs)
            Try
                sender.ToString()

                GetType(FilterControl).GetMethod("OnPropertyClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Me, New Object() {sender, e})
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Bar buttons raise ItemClick with a BarButtonItem. The column in its Tag is therefore
        ''' rewrapped in a DXMenuItem, giving the base handler the same kind of sender
        ''' OnCustomPropertyClick passes.
        ''' </summary>
        Private Sub OnCustomBarPropertyClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            Try
                Dim bbi As BarButtonItem = TryCast(e.Item, BarButtonItem)
                Dim dxmi As DXMenuItem = New DXMenuItem With {.Tag = bbi.Tag}
                GetType(FilterControl).GetMethod("OnPropertyClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Me, New Object() {dxmi, e})
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' No group, or a logical group (And, Or, NotAnd, NotOr), places no restriction on
        ''' properties. Any other group type returns True, so the property menu is limited to paths
        ''' under that group's menu string.
        ''' </summary>
        Private Function IsPropertyFilterNeeded(gn As GroupNode) As Boolean
            If gn Is Nothing Then Return False
            Select Case gn.NodeType
                Case GroupType.And, GroupType.Or, GroupType.NotAnd, GroupType.NotOr
                    Return False
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' The test is case-sensitive, so only an uppercase F marks a fixed list.
        ''' </summary>
        Private Function IsDataLookupStringFixed(lookupString As String) As Boolean
            Return lookupString.StartsWith("F")
        End Function

        ''' <summary>
        ''' Loads each key at most once per cache dictionary; a key already present, even with an
        ''' empty list, is not reloaded until RefreshData replaces the dictionary.
        ''' </summary>
        Private Sub EnsureCacheIsUpdated(lmoi As EvvaLinObjectModelInformation)
            If _lookupCache IsNot Nothing AndAlso Not _lookupCache.ContainsKey(lmoi.ObjectModelKey) Then
                AddLookupToCache(lmoi.ObjectModelKey)
            End If
        End Sub
#End Region

#Region "Clause Menu Functionality"

        ''' <summary>
        ''' Clause menus are shown through MenuManagerHelper with a point in control coordinates,
        ''' unlike the properties popup, which needs a screen point.
        ''' </summary>
        Private Sub ShowClauseMenu()
            Dim clauseMenu As DXPopupMenu = New DXPopupMenu
            BuildClauseMenu(clauseMenu)

            Dim focusedItemInfo As FilterLabelInfoTextViewInfo = CType(GetType(FilterControl).GetProperty("FocusedItem", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Me, Nothing), FilterLabelInfoTextViewInfo)
            Dim menuPositionAnchor As Point = New Point(focusedItemInfo.ItemBounds.X, focusedItemInfo.Bottom)
            MenuManagerHelper.ShowMenu(clauseMenu, LookAndFeel, Nothing, Me, menuPositionAnchor)
        End Sub

        Private Sub BuildClauseMenu(clauseMenu As DXPopupMenu)
            ' CType throws InvalidCastException if the focused node is not a CustomClauseNode.
            Dim node = CType(FocusInfo.Node, CustomClauseNode)
            Dim propKey As EvvaLinObjectModelInformation = Nothing

            If (_objectLookup.ContainsKey(node.FirstOperand.PropertyName)) Then
                propKey = _objectLookup(node.FirstOperand.PropertyName)
            End If

            ' Known properties get only the comparers that suit their DataType, each routed
            ' through OnCustomClauseClick to the base handler; for example, a TypeNumber property
            ' offers six comparisons from GreaterThan to LessThanEqual.
            If (Not propKey Is Nothing) Then
                Select Case propKey.DataType
                    Case EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse)))
                    Case EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                         EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion,
                         EvvaLinObjectModelInformation.DataTypeEnum.TypeDate
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual)))
                    Case EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains)))
                    Case EvvaLinObjectModelInformation.DataTypeEnum.TypeAssigned
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned)))
                    Case EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual)))
                    Case EvvaLinObjectModelInformation.DataTypeEnum.TypeRole
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole)))
                        clauseMenu.Items.Add(CreateMenuItem(EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole), GetClauseType(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole)))
                    Case Else
                        Throw New UnknownObjectException("Unknown DataType: {0}", propKey.DataType)
                End Select
            Else
                ' A property not found in the lookup gets every comparer value. Each is labelled
                ' with the helper's menu text or, when that is empty, the ClauseType enum name,
                ' and is handled by the local OnClauseClick.
                For Each comparer As EvvaLinObjectModelInformation.DataTypeComparersEnum In [Enum].GetValues(GetType(EvvaLinObjectModelInformation.DataTypeComparersEnum))
                    Dim menuText As String

                    If String.IsNullOrEmpty(ClauseTypeEnumHelper.GetMenuStringByClauseType(GetClauseType(comparer))) Then
                        menuText = [Enum].GetName(GetType(ClauseType), GetClauseType(comparer))
                    Else
                        menuText = ClauseTypeEnumHelper.GetMenuStringByClauseType(GetClauseType(comparer))
                    End If
                    Dim mItem As DXMenuItem = New DXMenuItem(menuText, AddressOf OnClauseClick) With {.Tag = GetClauseType(comparer)}
                    clauseMenu.Items.Add(mItem)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Tag holds the ClauseType value, or a custom clause number from ClauseTypeEnumHelper,
        ''' that the base OnClauseClick applies.
        ''' </summary>
        Private Function CreateMenuItem(displayString As String, tag As Integer) As DXMenuItem
            Return New DXMenuItem(displayString, AddressOf OnCustomClauseClick) With {.Tag = tag}
        End Function

        ''' <summary>
        ''' Boolean, assignment and role comparers have no ClauseType member and use
        ''' ClauseTypeEnumHelper's custom values instead. A comparer not listed falls through and
        ''' returns 0.
        ''' </summary>
        Private Function GetClauseType(dtc As EvvaLinObjectModelInformation.DataTypeComparersEnum) As Integer
            Select Case dtc
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue
                    Return ClauseTypeEnumHelper.IsTrue
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse
                    Return ClauseTypeEnumHelper.IsFalse
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                    Return ClauseType.Equals
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                    Return ClauseType.Greater
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                    Return ClauseType.GreaterOrEqual
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                    Return ClauseType.Less
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                    Return ClauseType.LessOrEqual
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike
                    Return ClauseType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                    Return ClauseType.DoesNotEqual
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike
                    Return ClauseType.NotLike
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains
                    Return ClauseType.Contains
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                    Return ClauseType.DoesNotContain
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned
                    Return ClauseTypeEnumHelper.IsAssigned
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned
                    Return ClauseTypeEnumHelper.IsNotAssigned
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole
                    Return ClauseTypeEnumHelper.HasRole
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole
                    Return ClauseTypeEnumHelper.NotHasRole
            End Select
        End Function

        ''' <summary>
        ''' Sets the clause's operation from the menu item's Tag and redraws through the base
        ''' control's non-public RefreshTreeAfterNodeChange. It then raises FilterChanged and moves
        ''' focus one element right only if that element still belongs to the same clause node.
        ''' </summary>
        Public Sub OnClauseClick(ByVal sender As Object, ByVal e As EventArgs)
            Dim clause As ClauseNode = DirectCast(FocusInfo.Node, ClauseNode)
            clause.Operation = DirectCast(CType(sender, DXMenuItem).Tag, ClauseType)

            ' Type.EmptyTypes is an empty array, so the method is invoked with no arguments.
            GetType(FilterControl).GetMethod("RefreshTreeAfterNodeChange", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Me, Type.EmptyTypes)

            RaiseFilterChanged(New FilterChangedEventArgs(FilterChangedAction.OperationChanged, clause))

            Dim nextFocusInfo As FilterControlFocusInfo = FocusInfo.OnRight()

            If nextFocusInfo.Node Is FocusInfo.Node Then FocusInfo = nextFocusInfo
        End Sub

        ''' <summary>
        ''' Forwards to FilterControl's non-public OnClauseClick rather than the local public one,
        ''' because the method is looked up on GetType(FilterControl). Nothing is caught here, so a
        ''' failure propagates wrapped in a TargetInvocationException.
        ''' </summary>
        Private Sub OnCustomClauseClick(ByVal sender As Object, ByVal e As EventArgs)

            GetType(FilterControl).GetMethod("OnClauseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Me, New Object() {sender, e})

        End Sub
#End Region

#Region "Grouped Nodes Functionality"

        ''' <summary>
        ''' Builds one item per distinct, non-empty CollectionNodes string across the current
        ''' lookup, sorted. Each Tag pairs that string with the group type GroupTypeEnumHelper
        ''' derives from it, and OnCustomGroupClick hands the item to the base OnGroupClick.
        ''' Example: entries with Drives, Services and Drives give two items, Drives then Services.
        ''' </summary>
        Private Function BuildCollectionMenu() As DXSubMenuItem

            Dim collectionMenu As DXSubMenuItem = New DXSubMenuItem(collectionMatchConst)
            collectionMenu.Image = My.Resources.collection_matches

            Dim lists As List(Of String) = New List(Of String)

            For Each key As String In _objectLookup.Keys
                If (_objectLookup(key).CollectionNodes.Length > 0) Then
                    If Not lists.Contains(_objectLookup(key).CollectionNodes) Then
                        lists.Add(_objectLookup(key).CollectionNodes)
                    End If
                End If

            Next

            lists.Sort()

            For Each item As String In lists
                collectionMenu.Items.Add(New DXMenuItem(item, AddressOf OnCustomGroupClick) With {.Tag = New KeyValuePair(Of String, Integer)(item, GroupTypeEnumHelper.GetGroupTypeByMenuString(item))})
            Next

            Return collectionMenu
        End Function

        ''' <summary>
        ''' Forwards to the base non-public OnGroupClick; exceptions are not caught here.
        ''' </summary>
        Private Sub OnCustomGroupClick(ByVal sender As Object, ByVal e As EventArgs)
            GetType(FilterControl).GetMethod("OnGroupClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Me, New Object() {sender, e})
        End Sub

#Region "Node Comparison; Convert DX to Rule node"
        ''' <summary>
        ''' Walks a criteria tree depth first and appends converted nodes to parentNode. Groups and
        ''' Not operators become inner nodes whose children come from the recursion; binary and
        ''' function operators become leaves. Any other operator type, and Nothing, adds nothing, so
        ''' an empty filter yields a root with no children.
        ''' </summary>
        Private Sub RecursivelyGetSearchNodes(ByRef parentNode As AbstractSearch.AbstractSearchNode,
                                              master As CriteriaOperator)

            If TypeOf master Is BinaryOperator Then
                Dim bo As BinaryOperator = CType(master, BinaryOperator)
                Dim searchNode As AbstractSearch.AbstractSearchNode = ConvertBinaryOperatorToSearchNode(bo)
                parentNode.ChildrenNodes.Add(searchNode)

            ElseIf TypeOf master Is GroupOperator Then
                Dim go As GroupOperator = CType(master, GroupOperator)
                Dim groupnode As AbstractSearch.AbstractSearchNode = ConvertGroupOperatorToSearchNode(go)

                ' Children are converted into the new group node before it is attached, keeping
                ' operand order.
                For Each op As CriteriaOperator In go.Operands()
                    RecursivelyGetSearchNodes(groupnode, op)
                Next

                parentNode.ChildrenNodes.Add(groupnode)
            ElseIf TypeOf master Is FunctionOperator Then
                Dim fo As FunctionOperator = CType(master, FunctionOperator)
                Dim node As AbstractSearch.AbstractSearchNode = ConvertFunctionOperatorToSearchNode(fo)

                parentNode.ChildrenNodes.Add(node)
            ElseIf TypeOf master Is UnaryOperator Then
                Dim uo As UnaryOperator = CType(master, UnaryOperator)
                Dim uonode As AbstractSearch.AbstractSearchNode = ConvertUnaryOperatorToSearchNode(uo)

                parentNode.ChildrenNodes.Add(uonode)
                ' A Not node gets exactly one child, its converted operand, which
                ' GetCriteriaFromSearchNode later reads back as ChildrenNodes(0).
                RecursivelyGetSearchNodes(uonode, uo.Operand)
            End If

        End Sub

#Region "Single Node Conversion"
        ''' <summary>
        ''' The left operand must be an OperandProperty and the right an OperandValue; DirectCast
        ''' throws for any other shape, such as a property-to-property comparison. Nulls become
        ''' "NULL" in both DataKey and DataValue.
        ''' </summary>
        Private Function ConvertBinaryOperatorToSearchNode(bo As BinaryOperator) As AbstractSearch.AbstractSearchNode
            Dim asn As AbstractSearch.AbstractSearchNode = New AbstractSearch.AbstractSearchNode With {.ChildrenNodes = New List(Of AbstractSearch.AbstractSearchNode), .ComparisonOperator = Nothing}

            Dim lo As OperandProperty = DirectCast(bo.LeftOperand, OperandProperty)
            Dim ro As OperandValue = DirectCast(bo.RightOperand, OperandValue)
            Dim firstString As String
            Dim secondString As String
            Dim dataType As EvvaLinObjectModelInformation.DataTypeEnum = GetModelType(lo.PropertyName)

            firstString = nullText
            secondString = nullText

            If (dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion OrElse dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber) Then
                ' Numbers and versions are stored with ToString, so decimal values follow the
                ' current culture's formatting.
                firstString = If(TypeOf ro.XmlValue Is NullValue, nullText, ro.Value.ToString)
                secondString = firstString
            ElseIf (dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeDate) Then
                ' Dates are stored as yyyy/MM/dd text, which ConvertDataValueType parses back with
                ' Convert.ToDateTime on load. In a .NET format the slash is the date-separator
                ' placeholder, so the current culture's separator is written.
                firstString = If(TypeOf ro.XmlValue Is NullValue, nullText, Convert.ToDateTime(ro.XmlValue).ToString("yyyy/MM/dd"))
                secondString = firstString
            Else
                ' KeyValueData comes from lookup combo boxes: the key goes to DataKey and the
                ' display text to DataValue, which ConvertSearchNodeToCriteriaOperator reassembles
                ' for TypeEquality properties.
                If (TypeOf ro.Value Is KeyValueData) Then
                    Dim kvd As KeyValueData = TryCast(ro.Value, KeyValueData)
                    secondString = kvd.Value
                    firstString = kvd.Key
                Else
                    firstString = If(TypeOf ro.XmlValue Is NullValue, nullText, ro.Value.ToString)
                    secondString = firstString
                End If

            End If

            asn.DataKey = firstString
            asn.DataValue = secondString

            asn.EvvaLinModeOperator = ConvertBinaryOperatorType(bo.OperatorType)
            asn.EvvaLinObjectKey = lo.PropertyName
            ' The object name is the lookup's display text, or empty when the property is not in
            ' the lookup.
            asn.EvvaLinObjectName = If(_objectLookup.ContainsKey(lo.PropertyName),
                _objectLookup(lo.PropertyName).ObjectModelText,
                String.Empty)

            asn.NodeType = AbstractSearch.SearchType.ComparisonNode

            Return asn
        End Function

        ''' <summary>
        ''' Converts Contains and Custom function operators into a comparison leaf by reading each
        ''' operand by kind. The property gives key and name, and a non-constant OperandValue gives
        ''' either the comparer name (Custom) or the search text (Contains). ConstantValue operands
        ''' fill DataKey or DataValue by comparer. CreateFunctionOperatorFromNode writes the
        ''' comparer first, so ltComparer is set before constants are read.
        ''' </summary>
        Private Function ConvertFunctionOperatorToSearchNode(fo As FunctionOperator) As AbstractSearch.AbstractSearchNode
            Dim asn As AbstractSearch.AbstractSearchNode = New AbstractSearch.AbstractSearchNode
            Dim ltComparer As EvvaLinObjectModelInformation.DataTypeComparersEnum

            For i As Integer = 0 To fo.Operands.Count - 1
                If TypeOf fo.Operands(i) Is OperandProperty Then
                    Dim lo As String = CType(fo.Operands(i), OperandProperty).PropertyName

                    asn.EvvaLinObjectName = If(_objectLookup.ContainsKey(lo), _objectLookup(lo).ObjectModelText, "Unknown")
                    asn.EvvaLinObjectKey = lo
                ElseIf TypeOf fo.Operands(i) Is OperandValue AndAlso Not (TypeOf fo.Operands(i) Is ConstantValue) Then
                    Dim ro As OperandValue = CType(fo.Operands(i), OperandValue)
                    Try
                        If (fo.OperatorType = FunctionOperatorType.Custom) Then
                            ltComparer = DirectCast([Enum].Parse(GetType(EvvaLinObjectModelInformation.DataTypeComparersEnum), ro.Value.ToString()), EvvaLinObjectModelInformation.DataTypeComparersEnum)
                        Else
                            asn.DataKey = If(ro.Value IsNot Nothing, ro.Value.ToString(), Nothing)
                            asn.DataValue = asn.DataKey
                        End If
                    Catch ex As Exception
                        ' A value that is not a comparer name falls back to Equals, which sends
                        ' any later constants to the empty-string branch.
                        ltComparer = EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                    End Try
                ElseIf TypeOf fo.Operands(i) Is ConstantValue Then
                    Dim co As ConstantValue = CType(fo.Operands(i), ConstantValue)

                    Select Case ltComparer
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole, EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole
                            ' Example: operands ["HasRole", property, a GUID-shaped string,
                            ' "Admin"] store the GUID-shaped string as DataKey and "Admin" as
                            ' DataValue; any constant not matching IsGuid goes to DataValue.
                            If IsGuid(co.Value.ToString()) Then
                                asn.DataKey = co.Value.ToString()
                            Else
                                asn.DataValue = co.Value.ToString()
                            End If
                        Case Else
                            'This is bad, use constant value
                            asn.DataKey = String.Empty
                            asn.DataValue = String.Empty
                    End Select
                End If
            Next

            asn.ChildrenNodes = New List(Of AbstractSearch.AbstractSearchNode)
            ' For Custom the comparer is read again from operand 0, which must be an OperandValue
            ' holding a comparer name; a name not in the enum throws NotImplementedException from
            ' ConvertFunctionOperatorType.
            asn.EvvaLinModeOperator = If(fo.OperatorType = FunctionOperatorType.Custom,
                                         ConvertFunctionOperatorType(fo.OperatorType, CType(fo.Operands.Item(0), OperandValue)),
                                         ConvertFunctionOperatorType(fo.OperatorType))

            asn.NodeType = AbstractSearch.SearchType.ComparisonNode

            ' Unset values become "NULL", matching the binary conversion; for example, an IsTrue
            ' function with only a property operand stores NULL in both fields.
            If (asn.DataKey Is Nothing) Then
                asn.DataKey = nullText
            End If

            If (asn.DataValue Is Nothing) Then
                asn.DataValue = nullText
            End If


            Return asn
        End Function

        ''' <summary>
        ''' Only Contains and defined Custom comparer names are accepted; every other function type,
        ''' and Custom without an operand, throws.
        ''' </summary>
        Private Function ConvertFunctionOperatorType(dxOperator As FunctionOperatorType,
                                                     Optional customType As OperandValue = Nothing) As EvvaLinObjectModelInformation.DataTypeComparersEnum
            Select Case dxOperator
                Case FunctionOperatorType.Contains
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains
                Case FunctionOperatorType.Custom
                    If customType IsNot Nothing Then
                        If ([Enum].IsDefined(GetType(EvvaLinObjectModelInformation.DataTypeComparersEnum), CStr(customType.Value).ToString)) Then
                            Return [Enum].Parse(GetType(EvvaLinObjectModelInformation.DataTypeComparersEnum), CStr(customType.Value).ToString())
                        Else
                            Throw New NotImplementedException(String.Format("Unknown Custom Function Operator: {0}", dxOperator.ToString()))
                        End If
                    End If
            End Select

            Throw New NotImplementedException(String.Format("Unknown FunctionOperatorType: {0}", dxOperator.ToString()))
        End Function

        ''' <summary>
        ''' Collection groups (AnyMeetsNode) record the group's menu string as both name and key.
        ''' When XML is loaded, ConvertGroupOperatorType turns that name back into the numeric group
        ''' type, so the string must round-trip through GroupTypeEnumHelper.
        ''' </summary>
        Private Function ConvertGroupOperatorToSearchNode(go As GroupOperator) As AbstractSearch.AbstractSearchNode
            Dim node As AbstractSearch.AbstractSearchNode = New AbstractSearch.AbstractSearchNode
            node.NodeType = ConvertGroupOperatorType(go.OperatorType)
            If (node.NodeType = AbstractSearch.SearchType.AnyMeetsNode) Then
                node.EvvaLinObjectName = GroupTypeEnumHelper.GetMenuStringByGroupType(CInt(go.OperatorType))
                node.EvvaLinObjectKey = GroupTypeEnumHelper.GetMenuStringByGroupType(CInt(go.OperatorType))
            End If
            node.ChildrenNodes = New List(Of AbstractSearch.AbstractSearchNode)

            Return node
        End Function
#End Region

        ''' <summary>
        ''' The defined DevExpress values And and Or map to And and Or nodes. The custom collection
        ''' group numbers are not defined in GroupOperatorType, so they are matched as integers
        ''' against GroupTypeEnumHelper, and each listed one becomes AnyMeetsNode. Any other value
        ''' throws.
        ''' </summary>
        Private Function ConvertGroupOperatorType(dxOperator As GroupOperatorType) As AbstractSearch.SearchType

            If ([Enum].IsDefined(GetType(GroupOperatorType), dxOperator)) Then
                Select Case dxOperator
                    Case GroupOperatorType.And
                        Return AbstractSearch.SearchType.AndNode
                    Case GroupOperatorType.Or
                        Return AbstractSearch.SearchType.OrNode
                End Select
            Else
                Select Case CInt(dxOperator)
                    Case GroupTypeEnumHelper.MemorySlots,
                         GroupTypeEnumHelper.Processes,
                         GroupTypeEnumHelper.Processors,
                         GroupTypeEnumHelper.Services,
                         GroupTypeEnumHelper.Applications,
                         GroupTypeEnumHelper.Tickets,
                         GroupTypeEnumHelper.Drives,
                         GroupTypeEnumHelper.ClientPasswords,
                         GroupTypeEnumHelper.LocationPasswords,
                         GroupTypeEnumHelper.DeviceLibrary
                        Return AbstractSearch.SearchType.AnyMeetsNode
                End Select
            End If


            Throw New NotImplementedException(String.Format("Unknown DX Group operator type: {0}", dxOperator))
        End Function

        ''' <summary>
        ''' Converts a search node type into the equivalent DX GroupOperatorType.
        ''' </summary>
        ''' <param name="ltOperator">The search node type</param>
        ''' <param name="node">The node, used to resolve collection groups by name</param>
        ''' <returns>A GroupOperatorType equivillent</returns>
        Private Function ConvertGroupOperatorType(ltOperator As AbstractSearch.SearchType, node As AbstractSearch.AbstractSearchNode) As DevExpress.Data.Filtering.GroupOperatorType
            ' Reverse of the conversion above; AnyMeetsNode relies on the node name, not the key,
            ' to recover the group type.
            If ([Enum].IsDefined(GetType(AbstractSearch.SearchType), ltOperator)) Then
                Select Case ltOperator
                    Case AbstractSearch.SearchType.AndNode
                        Return GroupOperatorType.And
                    Case AbstractSearch.SearchType.AnyMeetsNode
                        Return GroupTypeEnumHelper.GetGroupTypeByMenuString(node.EvvaLinObjectName)
                    Case AbstractSearch.SearchType.OrNode
                        Return GroupOperatorType.Or
                End Select
            End If

            Throw New UnknownObjectException("Unknown LT Group operator type: {0}", ltOperator)
        End Function

        ''' <summary>
        ''' Maps DevExpress binary comparisons to comparers; arithmetic and bitwise operators all
        ''' become IsTrue, and any other type throws NotImplementedException.
        ''' </summary>
        Private Function ConvertBinaryOperatorType(dxOperator As BinaryOperatorType) As EvvaLinObjectModelInformation.DataTypeComparersEnum
            Select Case dxOperator
                Case BinaryOperatorType.Equal
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                Case BinaryOperatorType.Greater
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                Case BinaryOperatorType.GreaterOrEqual
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                Case BinaryOperatorType.Less
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                Case BinaryOperatorType.LessOrEqual
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                Case BinaryOperatorType.Like
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike
                Case BinaryOperatorType.NotEqual
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                Case BinaryOperatorType.BitwiseAnd,
                    BinaryOperatorType.BitwiseOr,
                    BinaryOperatorType.BitwiseXor,
                    BinaryOperatorType.Divide,
                    BinaryOperatorType.Minus,
                    BinaryOperatorType.Modulo,
                    BinaryOperatorType.Multiply,
                    BinaryOperatorType.Plus
                    Return EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue
                Case Else
                    Throw New NotImplementedException(String.Format("Unknown BinaryOperatorType: {0}", dxOperator.ToString()))
            End Select
        End Function
        ''' <summary>
        ''' Reverse mapping used when rebuilding criteria, where several comparers share one
        ''' DevExpress operator. NotTextLike becomes Like because its negation comes from the
        ''' UnaryOperator placed around it, and IsTrue and IsFalse both become Equal. Contains and
        ''' NotContains throw because they are built as FunctionOperators.
        ''' </summary>
        Private Function ConvertBinaryOperatorType(ltOperator As EvvaLinObjectModelInformation.DataTypeComparersEnum?) As BinaryOperatorType
            Select Case ltOperator
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                    Return BinaryOperatorType.Equal
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                    Return BinaryOperatorType.NotEqual
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                    Return BinaryOperatorType.Greater
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                    Return BinaryOperatorType.Less
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                    Return BinaryOperatorType.LessOrEqual
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                    Return BinaryOperatorType.GreaterOrEqual
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike
                    Return BinaryOperatorType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike
                    Return BinaryOperatorType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue
                    Return BinaryOperatorType.Equal
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse
                    Return BinaryOperatorType.Equal
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned
                    Return BinaryOperatorType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned
                    Return BinaryOperatorType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole
                    Return BinaryOperatorType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole
                    Return BinaryOperatorType.Like
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains
                    'Unary
                    Throw New Exception("Attempt to convert function operator to binary operator")
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                    'Unary
                    Throw New Exception("Attempt to convert function operator to binary operator")
            End Select
        End Function
        ''' <summary>
        ''' Only Not sets a node type (NotNode) and the listed operators throw; the caller attaches
        ''' the converted operand as the single child.
        ''' </summary>
        Private Function ConvertUnaryOperatorToSearchNode(uo As UnaryOperator) As AbstractSearch.AbstractSearchNode
            Dim searchNode As AbstractSearch.AbstractSearchNode = New AbstractSearch.AbstractSearchNode

            Select Case uo.OperatorType
                Case UnaryOperatorType.Not
                    searchNode.NodeType = ConvertUnaryOperatorType(uo.OperatorType)
                Case UnaryOperatorType.TryCast,
                    UnaryOperatorType.IsNull,
                    UnaryOperatorType.BitwiseNot,
                    DevExpress.Data.Filtering.UnaryOperatorType.Minus
                    Throw New NotImplementedException(String.Format("Cannot convert unary operator to search node; unexpected unary operator: {0}", uo.OperatorType.ToString()))
            End Select

            Return searchNode
        End Function

        ''' <summary>
        ''' Not becomes NotNode; the listed operators throw, and any other value maps to AndNode.
        ''' </summary>
        Private Function ConvertUnaryOperatorType(opType As UnaryOperatorType) As AbstractSearch.SearchType
            Select Case opType
                Case UnaryOperatorType.Not
                    Return AbstractSearch.SearchType.NotNode
                Case UnaryOperatorType.BitwiseNot,
                    UnaryOperatorType.IsNull,
                    UnaryOperatorType.Minus,
                    UnaryOperatorType.TryCast
                    Throw New NotImplementedException(String.Format("Cannot convert unary operator to search node; unexpected unary operator: {0}", opType.ToString()))
                Case Else
                    Return AbstractSearch.SearchType.AndNode
            End Select
        End Function

        ''' <summary>
        ''' Only NotNode converts; every other search type, defined or not, throws
        ''' UnknownObjectException.
        ''' </summary>
        Private Function ConvertUnaryOperatorType(ltOperator As AbstractSearch.SearchType, node As AbstractSearch.AbstractSearchNode) As DevExpress.Data.Filtering.UnaryOperatorType
            If ([Enum].IsDefined(GetType(AbstractSearch.SearchType), ltOperator)) Then
                Select Case ltOperator
                    Case AbstractSearch.SearchType.NotNode
                        Return UnaryOperatorType.Not
                    Case Else
                        Throw New UnknownObjectException("Could not convert unary operator; Search Type not recognized as Unary: {0}", ltOperator.ToString())
                End Select
            End If

            Throw New UnknownObjectException("Unknwon LT Search Type: {0}", ltOperator)
        End Function

        ''' <summary>
        ''' Folds a Not into the comparer instead of keeping a separate node: TextLike becomes
        ''' NotTextLike and Contains becomes NotContains, while other comparers and unary types are
        ''' left unchanged.
        ''' </summary>
        Private Sub ApplyUnaryOperatorToSearchNode(uot As UnaryOperatorType, asn As AbstractSearch.AbstractSearchNode)
            Select Case uot
                Case UnaryOperatorType.Not
                    Select Case asn.EvvaLinModeOperator
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike
                            asn.EvvaLinModeOperator = EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains
                            asn.EvvaLinModeOperator = EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                    End Select
            End Select
        End Sub
#End Region

#Region "Abstract Search Node to DX Node Conversion"
        ''' <summary>
        ''' Loads a saved search from a document by passing its InnerXml to the string overload.
        ''' </summary>
        Public Sub LoadXML(xml As XmlDocument)
            LoadXML(xml.InnerXml)
        End Sub

        ''' <summary>
        ''' Rebuilds criteria depth first. Group operators receive every converted child in order, a
        ''' Not operator takes only the first child as its operand, and comparison leaves are
        ''' returned as built. A Not node without children leaves the operand unset.
        ''' </summary>
        Private Function GetCriteriaFromSearchNode(rootSearchNode As AbstractSearch.AbstractSearchNode) As CriteriaOperator
            Dim parent As CriteriaOperator = ConvertSearchNodeToCriteriaOperator(rootSearchNode)

            If TypeOf parent Is GroupOperator Then
                For Each childSearchNode As AbstractSearch.AbstractSearchNode In rootSearchNode.ChildrenNodes
                    Dim childCritOper As CriteriaOperator = GetCriteriaFromSearchNode(childSearchNode)
                    CType(parent, GroupOperator).Operands.Add(childCritOper)
                Next
            ElseIf TypeOf parent Is UnaryOperator Then
                'This is always the result of a negation; the number of children can only be 1
                Dim sn As AbstractSearch.AbstractSearchNode = If(rootSearchNode.ChildrenNodes.Count > 0, rootSearchNode.ChildrenNodes(0), Nothing)
                Dim co As CriteriaOperator = If(sn IsNot Nothing, GetCriteriaFromSearchNode(sn), Nothing)

                If co IsNot Nothing Then
                    CType(parent, UnaryOperator).Operand = co
                End If
            Else
                Return parent
            End If
            Return parent
        End Function

        ''' <summary>
        ''' Converts one node without its children. Binary comparers become a BinaryOperator, and
        ''' NotTextLike and NotContains become Not over an inner operator. The rest (role,
        ''' assignment, boolean and Contains comparers) become FunctionOperators.
        ''' </summary>
        Private Function ConvertSearchNodeToCriteriaOperator(node As AbstractSearch.AbstractSearchNode) As CriteriaOperator
            Dim response As CriteriaOperator

            Select Case node.NodeType
                Case AbstractSearch.SearchType.AndNode,
                    AbstractSearch.SearchType.OrNode,
                    AbstractSearch.SearchType.AnyMeetsNode
                    Dim gp As GroupOperator = New GroupOperator
                    gp.OperatorType = ConvertGroupOperatorType(node.NodeType, node)
                    response = gp
                Case AbstractSearch.SearchType.NotNode
                    Dim uo As UnaryOperator = New UnaryOperator
                    uo.OperatorType = ConvertUnaryOperatorType(node.NodeType, node)
                    response = uo
                Case AbstractSearch.SearchType.ComparisonNode
                    'Detects Node Type
                    If (_objectLookup.ContainsKey(node.EvvaLinObjectKey)) Then
                        Dim GenericType As EvvaLinObjectModelInformation.DataTypeEnum = GetModelType(node.EvvaLinObjectKey)
                        If (IsEvvaLinOperatorBinary(node.EvvaLinModeOperator)) Then
                            If (GenericType = EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality) Then
                                ' TypeEquality values are rebuilt as KeyValueData from DataKey and
                                ' DataValue, the same kind of pair the lookup combo boxes hold.
                                Dim bo As BinaryOperator = New BinaryOperator With {.LeftOperand = New OperandProperty(node.EvvaLinObjectKey), .OperatorType = ConvertBinaryOperatorType(node.EvvaLinModeOperator), .RightOperand = New OperandValue(ConvertDataValueType(GenericType, New KeyValueData(node.DataKey, node.DataValue)))}
                                response = bo
                            Else
                                Dim bo As BinaryOperator = New BinaryOperator With {.LeftOperand = New OperandProperty(node.EvvaLinObjectKey), .OperatorType = ConvertBinaryOperatorType(node.EvvaLinModeOperator), .RightOperand = New OperandValue(ConvertDataValueType(GenericType, node.DataValue))}
                                response = bo
                            End If
                        ElseIf (IsEvvaLinOperatorUnary(node.EvvaLinModeOperator)) Then
                            Dim cop As CriteriaOperator = GetCriteriaOperandForUnaryOperator(node)
                            ' The node keeps NotTextLike or NotContains as its comparer;
                            ' GetCriteriaOperandForUnaryOperator builds the positive operator that
                            ' sits beneath the Not.
                            Dim uo As UnaryOperator = New UnaryOperator With {.OperatorType = UnaryOperatorType.Not, .Operand = cop}
                            response = uo
                        Else
                            response = CreateFunctionOperatorFromNode(node)
                        End If
                    Else
                        Throw New Exception(String.Format("Unknown property:{0}", node.EvvaLinObjectKey))
                    End If
                Case Else
                    Throw New UnknownObjectException("Could not identify criteria node type: {0}", node.NodeType.ToString())

            End Select

            Return response
        End Function

        ''' <summary>
        ''' Builds the operand placed under the Not: NotContains becomes a Contains function and
        ''' NotTextLike a Like binary operator. Example: NotTextLike on a property with value "abc"
        ''' yields Not(property Like "abc").
        ''' </summary>
        Private Function GetCriteriaOperandForUnaryOperator(node As AbstractSearch.AbstractSearchNode) As CriteriaOperator
            Dim dataType As EvvaLinObjectModelInformation.DataTypeEnum = GetModelType(node.EvvaLinObjectKey)

            Select Case node.NodeType
                Case AbstractSearch.SearchType.AndNode,
                     AbstractSearch.SearchType.OrNode,
                     AbstractSearch.SearchType.AnyMeetsNode
                    Dim go As GroupOperator = New GroupOperator
                    go.OperatorType = ConvertGroupOperatorType(node.NodeType, node)
                    Return go
                Case AbstractSearch.SearchType.ComparisonNode
                    'Depends on function operator type
                    Select Case node.EvvaLinModeOperator
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                            'Can be represented as a FunctionOperator
                            Return CreateFunctionOperatorFromNode(node)
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike
                            'Should be binary
                            Return New BinaryOperator With {.LeftOperand = New OperandProperty(node.EvvaLinObjectKey), .OperatorType = ConvertBinaryOperatorType(node.EvvaLinModeOperator), .RightOperand = New OperandValue(ConvertDataValueType(dataType, node.DataValue))}
                        Case Else
                            Throw New UnknownObjectException("Operator type does not belong to a Unary operator, was attempted anyway: {0}", node.EvvaLinModeOperator)
                    End Select
                Case AbstractSearch.SearchType.NotNode
                    Throw New NotImplementedException("Cannot create CriteriaOperator")
                Case Else
                    Throw New UnknownObjectException("Cannot create operand for Unary Operator Unknown SearchType: {0}", node.NodeType)
            End Select

        End Function

        ''' <summary>
        ''' The operand layout here fixes what ConvertFunctionOperatorToSearchNode reads back. Role
        ''' comparers get comparer name, property, a DataKey constant and a DataValue constant.
        ''' Contains and NotContains get a Contains function of property and DataValue, with
        ''' NotContains's negation added by the caller. Others, such as IsTrue or IsAssigned, get
        ''' only comparer name and property.
        ''' </summary>
        Private Function CreateFunctionOperatorFromNode(node As AbstractSearch.AbstractSearchNode) As FunctionOperator
            Dim fo As FunctionOperator = New FunctionOperator With {.OperatorType = FunctionOperatorType.Custom}

            Select Case node.EvvaLinModeOperator
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole,
                     EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole
                    fo.Operands.Add(New OperandValue(node.EvvaLinModeOperator.ToString))
                    fo.Operands.Add(New OperandProperty(node.EvvaLinObjectKey))
                    fo.Operands.Add(New ConstantValue(node.DataKey))
                    fo.Operands.Add(New ConstantValue(node.DataValue))
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains,
                     EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                    fo.OperatorType = FunctionOperatorType.Contains
                    fo.Operands.Add(New OperandProperty(node.EvvaLinObjectKey))
                    fo.Operands.Add(New OperandValue(node.DataValue))
                Case Else
                    fo.Operands.Add(New OperandValue(node.EvvaLinModeOperator.ToString))
                    fo.Operands.Add(New OperandProperty(node.EvvaLinObjectKey))
            End Select
            Return fo
        End Function

        ''' <summary>
        ''' Given the EvvaLin Object Key, returns the DataType of the particular object
        ''' </summary>
        ''' <param name="evvaLinObjectName">The EvvaLin ObjectKey</param>
        ''' <returns>Returns the corresponding EvvaLinObjectModelInformation.DataTypeEnum; assumes String as default</returns>
        Private Function GetModelType(evvaLinObjectName As String) As EvvaLinObjectModelInformation.DataTypeEnum
            If (_objectLookup.ContainsKey(evvaLinObjectName)) Then
                Return _objectLookup(evvaLinObjectName).DataType
            Else
                'Assume string if not found
                Return EvvaLinObjectModelInformation.DataTypeEnum.TypeText
            End If
        End Function

        ''' <summary>
        ''' Since the XMLdocument stores all values as strings, it's important to convert them back in the program context
        ''' This accomplishes that
        ''' </summary>
        ''' <param name="dataType">The EvvaLinModel dataType</param>
        ''' <param name="dataValue">The object to be converted</param>
        ''' <returns>Either a converted DateTime or the original object</returns>
        Private Function ConvertDataValueType(dataType As EvvaLinObjectModelInformation.DataTypeEnum, dataValue As Object) As Object
            Select Case dataType
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeDate
                    ' Parses with the current culture, reading back the yyyy/MM/dd text written by
                    ' ConvertBinaryOperatorToSearchNode; "NULL" or other unparsable text throws
                    ' FormatException.
                    Return Convert.ToDateTime(dataValue)
                Case Else
                    Return dataValue
            End Select
        End Function

        ''' <summary>
        ''' NotTextLike and NotContains are the comparers stored as a Not around another operator;
        ''' IsEvvaLinOperatorBinary never accepts these two, so the two checks in
        ''' ConvertSearchNodeToCriteriaOperator never both match.
        ''' </summary>
        Private Function IsEvvaLinOperatorUnary(ltOperator As EvvaLinObjectModelInformation.DataTypeComparersEnum?) As Boolean
            Select Case ltOperator
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Determines if an operator is bidary
        ''' </summary>
        ''' <param name="ltOperator">The function to be tested</param>
        ''' <returns>True if a comparison operator like Equals, GreaterThan, LessThanEqual, etc; False otherwise</returns>
        Private Function IsEvvaLinOperatorBinary(ltOperator As EvvaLinObjectModelInformation.DataTypeComparersEnum?) As Boolean
            Select Case ltOperator
                Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual,
                    EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike
                    Return True
                Case Else
                    Return False
            End Select
        End Function
#End Region

        ''' <summary>
        ''' Turns the FilterCriteria into raw SQL.
        ''' </summary>
        ''' <param name="inclColumns">Includes columns, defaults to true, otherwise returns * from table.</param>
        ''' <returns>The SQL string, or an empty string if there is no filter.</returns>
        Public Function GetSQL(Optional inclColumns As Boolean = True) As String
            If FilterCriteria Is Nothing Then
                Return String.Empty
            End If

            ' The criteria tree is converted into an AbstractSearch under an And root, and the SQL
            ' context builds the statement for the current target type.
            Dim sn As AbstractSearch = GetAbstractSearchFromFilterCriteria()

            Return _sqlContext.ConvertAbstractSearchToSql(TargetType, sn, inclColumns, True)
        End Function

        ''' <summary>
        ''' Same conversion as GetSQL, but returns the SQL context's information holder, or Nothing
        ''' when there is no filter; both flags are passed as True.
        ''' </summary>
        Public Function GetSQLInformationHolder() As ManagedSqlContext.SqlInformationHolder
            If FilterCriteria Is Nothing Then
                Return Nothing
            End If
            Dim ab As AbstractSearch = GetAbstractSearchFromFilterCriteria()

            Return _sqlContext.ConvertAbstractSearchToSqlInformationHolder(TargetType, ab, True, True)
        End Function

        ''' <summary>
        ''' Serialises the current filter as an And root around the converted criteria; with no
        ''' filter the root has no children.
        ''' </summary>
        Public Function GetXML() As String
            Dim bAs As AbstractSearch = New AbstractSearch
            Dim ab As AbstractSearch = GetAbstractSearchFromFilterCriteria()

            Return ab.ConvertToXml()
        End Function

        ''' <summary>
        ''' Reverses GetXML: a root And with children is unwrapped and only its first child is
        ''' converted, since GetXML places the whole criteria under one such root. Any other root is
        ''' converted whole. Assigning FilterCriteria replaces the current filter.
        ''' </summary>
        Public Sub LoadXML(xml As String)
            Dim bs As AbstractSearch = New AbstractSearch
            bs.RevertFromXml(xml.ToString())

            Dim nc As CriteriaOperator
            If bs.RootNode.NodeType = AbstractSearch.SearchType.AndNode AndAlso bs.RootNode.ChildrenNodes.Count > 0 Then
                nc = GetCriteriaFromSearchNode(bs.RootNode.ChildrenNodes(0))
            Else
                nc = GetCriteriaFromSearchNode(bs.RootNode)
            End If

            FilterCriteria = nc
        End Sub

        ''' <summary>
        ''' Clears through the model's FilterString; the TargetType setter calls this before each
        ''' change.
        ''' </summary>
        Public Sub ClearSearch()
            FilterString = String.Empty
        End Sub

        ''' <summary>
        ''' If the targetType has changed, update.
        ''' </summary>
        ''' <param name="newTargetType">The EvvaLinObjectModel target type</param>
        Public Sub UpdateTargetType(newTargetType As Integer)
            ' Invalid or unchanged values are ignored. A change clears the filter in the setter,
            ' then reloads the lookup and filter columns, while cached lookup lists are kept.
            If (IsValidTargetType(newTargetType)) Then
                If (TargetType <> newTargetType) Then
                    TargetType = newTargetType
                    LoadCriticalData()
                End If
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Supplies the custom model that FilterCriteria, FilterString and the clause-node casts
        ''' depend on.
        ''' </summary>
        Protected Overrides Function CreateModel() As WinFilterTreeNodeModel
            Return New CustomFilterTreeNodeModel(Me)
        End Function

        ''' <summary>
        ''' Returns an And Node SearchRoot, derived from the Filter Control Criteria.  For Example, If the Filter Control has only one 
        ''' node, the search result returned will be an And Node SearchRoot encapsulating that single node.
        ''' </summary>
        ''' <returns>An And Node SearchRoot, encapsulating all members in the FilterControlCriteria</returns>
        Private Function GetAbstractSearchFromFilterCriteria() As AbstractSearch
            Dim bs As AbstractSearch = New AbstractSearch
            bs.SetAsAndSearch()  'Creating an "And Node" may be excessive -- may only want to build the tree from nodes that aren't And nodes.
            ' With no filter, FilterCriteria is Nothing and the recursion adds nothing, leaving an
            ' empty And root.
            RecursivelyGetSearchNodes(bs.RootNode, FilterCriteria)

            Return bs
        End Function

#Region "Events"
        ''' <summary>
        ''' Items are kept for the control's lifetime and appended to every later right-click menu,
        ''' after Refresh.
        ''' </summary>
        Public Sub AddEntryToContextMenu(itemTitle As String, handler As EventHandler)
            _contextMenuItems.Add(New DXMenuItem(itemTitle, handler))
        End Sub

        ''' <summary>
        ''' Discards all cached drop-down lists before reloading, so the editor creation in
        ''' LoadCriticalData queries every lookup again.
        ''' </summary>
        Private Sub RefreshData(sender As Object, e As EventArgs)
            _lookupCache = New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
            LoadCriticalData()
            _propertiesPopUpMenu = Nothing
        End Sub
#End Region

#Region "Private Helper Methods"
        ''' <summary>
        ''' Loads all critical data for the initial form load.
        ''' Can be reused later in a refresh if user-requested or if cache no longer matches
        ''' </summary>
        Private Sub LoadCriticalData()
            'Clear existing lookup objects, if any
            If _objectLookup.Count > 0 Then _objectLookup.Clear()

            'Fill LTOM Lookup objects for current target type
            Select Case TargetType
                ' Each repository returns a new dictionary for its target type; any other
                ' TargetType throws before the filter columns are touched.
                Case TypeEnum.Computer
                    _objectLookup = CType(_sqlContext.Computer(), ManagedSqlComputerRepository).GetObjectModelLookupInformation(False)
                Case TypeEnum.NetworkDevice
                    _objectLookup = CType(_sqlContext.NetworkDevices(), ManagedSqlNetworkDeviceRepository).GetObjectModelLookupInformation(False)
                Case TypeEnum.Contact
                    _objectLookup = CType(_sqlContext.Contacts(), ManagedSqlContactRepository).GetObjectModelLookupInformation(False)
                Case TypeEnum.MobileDevice
                    _objectLookup = CType(_sqlContext.MobileDevices(), ManagedSqlMobileDeviceRepository).GetObjectModelLookupInformation(False)
                Case Else
                    Throw New Exception("Unsupported Type")
            End Select

            'If necessary, clear out existing filter columns
            If MyBase.FilterColumns.Count > 0 Then
                MyBase.FilterColumns.Clear()
            End If

            'Then create the filter columns
            Dim delimitedFieldNames As New List(Of EvvaLinObjectModelInformation)
            ' Adds one unbound column per lookup entry, with caption ObjectModelText, field name
            ' ObjectModelKey, a system type from ConvertDataTypeToSystemType and the editor from
            ' GetRepoItemForType. The caption's dot-separated segments later drive the menu tree
            ' in GetFieldHierarchy, and the field name becomes the property name in criteria.
            For Each key In _objectLookup.Keys
                Dim repo As RepositoryItem = GetRepoItemForType(_objectLookup(key))
                Dim actualPropertyType As Type = ConvertDataTypeToSystemType(_objectLookup(key).DataType)
                Dim col As UnboundFilterColumn = New UnboundFilterColumn(_objectLookup(key).ObjectModelText,
                                                         _objectLookup(key).ObjectModelKey,
                                                         actualPropertyType,
                                                         repo,
                                                         FilterColumnClauseClass.Generic)
                MyBase.FilterColumns.Add(col)
            Next
        End Sub

        ''' <summary>
        ''' Accepts only the four target types that LoadCriticalData and BuildPopupMenu handle.
        ''' </summary>
        Private Function IsValidTargetType(tType As Integer) As Boolean
            Select Case tType
                Case TypeEnum.Computer, TypeEnum.MobileDevice, TypeEnum.Contact, TypeEnum.NetworkDevice
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Matches 32 hex digits in hyphen-separated groups of 8-4-4-4-12, optionally wrapped in
        ''' braces, in either letter case.
        ''' </summary>
        Public Shared Function IsGuid(s As String) As Boolean
            Dim rx As Regex = New Regex("^(\{){0,1}[0-9a-fA-F]{8}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{12}(\}){0,1}$", RegexOptions.Compiled)

            Return rx.IsMatch(s)
        End Function

        ''' <summary>
        ''' Builds the drop-down list for one key and stores it in _lookupCache, replacing any
        ''' existing entry. A leading F only marks the list as fixed and is removed first. KVP:
        ''' lists are parsed inline, MYSQL: lists run the remaining text as a query, and any other
        ''' prefix caches an empty list.
        ''' </summary>
        Private Sub AddLookupToCache(modelKey As String)

            Dim dataLookup = _objectLookup(modelKey).DataLookup
            Dim data As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))
            Dim kvp As KeyValuePair(Of String, String)

            If dataLookup.StartsWith("F") Then
                dataLookup = dataLookup.Substring(1) 'Remove the f -- what's left is the lookup string
            End If

            'Direct KVP lookup
            If dataLookup.StartsWith("KVP:") Then
                ' Pairs are separated by || and key from value by |; for example
                ' "KVP:a|Alpha||b|Beta" gives (a, Alpha) and (b, Beta). Empty entries, such as one
                ' after a trailing ||, are dropped.
                Dim specialCaseKVPItems As String() = dataLookup.Substring(4).Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)

                For Each singlePair As String In specialCaseKVPItems
                    Dim items As String() = singlePair.Split("|")

                    If items.Length > 0 Then
                        kvp = New KeyValuePair(Of String, String)(items(0), items(1))
                        data.Add(kvp)
                    End If
                Next
            ElseIf dataLookup.StartsWith("MYSQL:") Then
                ' Reads only the first table: with two or more columns, column 0 is the key and
                ' column 1 the display value; with one column the same text is used for both.
                Using ds As DataSet = _sqlContext.GetDataSet(dataLookup.Substring(6))
                    For Each dr As DataRow In ds.Tables(0).Rows
                        If ds.Tables(0).Columns.Count > 1 Then
                            kvp = New KeyValuePair(Of String, String)(dr(0).ToString(), dr(1).ToString())
                        Else
                            kvp = New KeyValuePair(Of String, String)(dr(0).ToString(), dr(0).ToString())
                        End If
                        data.Add(kvp)
                    Next
                End Using
            End If

            If _lookupCache.ContainsKey(modelKey) Then
                _lookupCache.Remove(modelKey)
                _lookupCache.Add(modelKey, data)
            Else
                _lookupCache.Add(modelKey, data)
            End If
        End Sub

        ''' <summary>
        ''' Gives each filter column's value type: TypeBoolean and TypeEquality map to Boolean,
        ''' TypeNumber to Decimal, TypeDate to DateTime, and the text-like types to String.
        ''' </summary>
        Private Function ConvertDataTypeToSystemType(dt As EvvaLinObjectModelInformation.DataTypeEnum) As System.Type
            Select Case dt
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeAssigned
                    Return GetType(String)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                    Return GetType(Boolean)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeDate
                    Return GetType(DateTime)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality
                    Return GetType(Boolean)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber
                    Return GetType(Decimal)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeRole
                    Return GetType(String)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                    Return GetType(String)
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion
                    Return GetType(String)
                Case Else
                    Throw New UnknownObjectException("Error getting corresponding system type. Unknown EvvaLin DataType: {0}", dt.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Returns SQL column expressions, some with backtick-quoted aliases, for Computer, Contact
        ''' and NetworkDevice; MobileDevice and any other value get an empty array.
        ''' </summary>
        Private Function GetDefaultColumnNames() As String()
            Select Case _targetType
                Case TypeEnum.Computer
                    Return {"Computers.Name as ComputerName", "Clients.Name as `Client Name`", "Computers.Domain", "Computers.UserName"}
                Case TypeEnum.Contact
                    Return {"Contacts.FirstName as `First Name`", "Contacts.LastName as `Last Name`", "Locations.Name", "Clients.Name"}
                Case TypeEnum.NetworkDevice
                    Return {"NetworkDevices.Name as `DeviceName`", "Clients.Name as `Client Name`"}
            End Select

            Return {}
        End Function
#End Region

    End Class
End Namespace
