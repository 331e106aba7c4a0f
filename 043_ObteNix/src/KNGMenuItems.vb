' Builds a catalogue of context-menu items once per owning ObteNix and, each time a popup opens,
' copies into a ContextMenuStrip only the items that fit the current selection and graph mode. The
' constructor calls CreateBasicMenuItem in a fixed order, dropping items the owner's flags forbid
' and wiring each kept item to the click handler for its object kind. SetupPopupMenu then walks
' that catalogue in order: CheckModeMenus filters by graph mode, and one of the CheckPopupMenuItem
' overloads decides visibility per object kind, rebuilding submenus as a side effect. Custom
' commands from the node or link are appended at the end. The click handlers read the owner's
' current selection again and forward to ObteNix methods; CreateGroupSubMenu and
' MenuItemsBlank_Group_Click share m_UngroupedList, so the group submenu must be built before its
' items are clicked.
Option Explicit On

Imports ObteNix.EnumMenuItemObject
Imports DranoTo
Imports Lassalle.Flow

Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Owns the context-menu catalogue for one ObteNix instance. The catalogue is shaped by the owner's
''' IsReadOnly, IsTesting, AllowGroup and GraphMode values as they are at construction, so later
''' changes to those flags only take effect through the per-popup checks, not through which items
''' exist or their Enabled state.
''' </summary>
Public Class KNGMenuItems
    ''' <summary>
    ''' Catalogue of KNGMenuItem objects in display order, separators included. The same instances
    ''' are added to the popup strip on every call to SetupPopupMenu, so their submenus and Enabled
    ''' state persist between popups until rebuilt.
    ''' </summary>
    Private m_baseMenu As New ArrayList
    ''' <summary>
    ''' Owning ObteNix, used for mode flags, the current selection and every action the handlers
    ''' perform. It is set to Nothing in Dispose.
    ''' </summary>
    Friend m_ObteNix As ObteNix
    ''' <summary>
    ''' Ungrouped KNGGroup objects in the same order as the entries CreateGroupSubMenu put in the
    ''' group submenu. MenuItemsBlank_Group_Click maps a clicked entry back to its group by index
    ''' into this list.
    ''' </summary>
    Private m_UngroupedList As New ArrayList
    ''' <summary>
    ''' The owner must be assigned before CreateBaseMenu runs, because every CreateBasicMenuItem
    ''' call reads the owner's mode flags.
    ''' </summary>
    Public Sub New(ByVal in_ObteNix As ObteNix)
        Me.m_ObteNix = in_ObteNix
        Me.CreateBaseMenu()
    End Sub
    ''' <summary>
    ''' The owner reference is dropped first, then every catalogue item is disposed, then both lists
    ''' are cleared and released. After this, SetupPopupMenu returns False because m_baseMenu is
    ''' Nothing.
    ''' </summary>
    Public Sub Dispose()
        Me.m_ObteNix = Nothing

        ' The loop runs from 1 to Count and indexes i - 1, so it visits indexes 0 to Count - 1.
        ' With an empty catalogue it does not run at all.
        Dim i As Integer
        For i = 1 To Me.m_baseMenu.Count
            Me.m_baseMenu.Item(i - 1).Dispose()
        Next
        Me.m_baseMenu.Clear()
        Me.m_baseMenu = Nothing
        Me.m_UngroupedList.Clear()
        Me.m_UngroupedList = Nothing
    End Sub
    ''' <summary>
    ''' Creates one catalogue entry and keeps it only if the owner's current flags allow it.
    ''' in_Features is handed to the KNGMenuItem constructor, which supplies IsEditOp, IsTestOp and
    ''' IsGroupOp. An item that is dropped here is never created again for this instance.
    ''' </summary>
    Private Sub CreateBasicMenuItem(ByVal in_Id As EnumMenu, ByVal in_MenuObjType As EnumMenuItemObject, Optional ByVal in_Features As Long = 0, Optional ByVal enabled As Boolean = True)
        'Adding some condition to disable some menu under the readonly model
        Dim menu As KNGMenuItem = New KNGMenuItem(CInt(in_Id), in_MenuObjType, in_Features)
        ' Each nested test removes one class of item. Edit operations are dropped when the owner
        ' is read-only, test operations when it is not testing, and group operations when grouping
        ' is not allowed. An item passes only if none of the three conditions applies.
        If Not (menu.IsEditOp And Me.m_ObteNix.IsReadOnly) Then
            If Not (menu.IsTestOp And Not Me.m_ObteNix.IsTesting) Then
                If Not (menu.IsGroupOp And Not Me.m_ObteNix.AllowGroup) Then
                    ' Enabled is fixed here from the caller's argument. A kept item can therefore
                    ' be visible but greyed out, which is separate from whether the popup shows it
                    ' at all.
                    menu.Enabled = enabled
                    Me.m_baseMenu.Add(menu)

                    ' The click handler is chosen by object kind, and each handler dispatches on
                    ' the item's Key. Separator entries match no case and get no handler.
                    Select Case in_MenuObjType
                        Case EnumMenuItemObject.Blank
                            AddHandler menu.Click, AddressOf Me.MenuItemsBlank_Click
                        Case EnumMenuItemObject.Group
                            AddHandler menu.Click, AddressOf Me.MenuItemsGroup_Click
                        Case EnumMenuItemObject.Link
                            AddHandler menu.Click, AddressOf Me.MenuItemsLink_Click
                        Case EnumMenuItemObject.PrimitiveNode
                            AddHandler menu.Click, AddressOf Me.MenuItemsPrimitiveNode_Click
                        Case EnumMenuItemObject.Selection
                            AddHandler menu.Click, AddressOf Me.MenuItemsSelection_Click
                    End Select
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Removes only the first catalogue entry whose Key equals in_ID. Returning straight after
    ''' Remove keeps the For Each from continuing over a collection it has just changed. Keys that
    ''' appear more than once, such as setRoot or HideBlocks, keep their later entries.
    ''' </summary>
    Public Sub RemoveMenu(ByVal in_ID As EnumMenu)
        Dim menu As KNGMenuItem
        For Each menu In m_baseMenu
            If menu.Key = in_ID Then
                ' Removing the entry from the catalogue means later popups never show it. The
                ' instance is not disposed here.
                m_baseMenu.Remove(menu)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' The call order fixes the order items appear in every popup and where separators may fall.
    ''' The same EnumMenu value can be registered under several object kinds, for example setRoot
    ''' for Group and PrimitiveNode, and each registration is a separate KNGMenuItem instance that
    ''' its own kind's check handles.
    ''' </summary>
    Private Sub CreateBaseMenu()
        ' ReadOnlyGraph is True exactly when the graph mode is DesignMode. Every item passed it as
        ' the enabled argument is therefore enabled only when the instance is built in DesignMode,
        ' and greyed out otherwise.
        Dim ReadOnlyGraph As Boolean = (m_ObteNix.GraphMode = EnumGraphMode.DesignMode)
        ' Separator entries are kept in the catalogue only as markers. SetupPopupMenu turns a run
        ' of them into at most one real ToolStripSeparator, and only between two shown items.
        CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.changeLinkType, EnumMenuItemObject.Link, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.switchLinkDirection, EnumMenuItemObject.Link, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.changeLinkAttributes, EnumMenuItemObject.Link, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.changeLinkShape, EnumMenuItemObject.Link, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.addNodeToComponent, EnumMenuItemObject.Group, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.setRoot, EnumMenuItemObject.Group, 2, True)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.AssociatedDesignMap, EnumMenuItemObject.Group, 0, True)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.collapse, EnumMenuItemObject.Group, 2, True)
        Me.CreateBasicMenuItem(EnumMenu.expand, EnumMenuItemObject.Group, 2, True)
        Me.CreateBasicMenuItem(EnumMenu.release, EnumMenuItemObject.Group, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.ungroup, EnumMenuItemObject.Group, 2, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.releaseCP, EnumMenuItemObject.Group, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.EditTag, EnumMenuItemObject.Group, 2, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.ReplaceTag, EnumMenuItemObject.Group, 2, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.DeleteTag, EnumMenuItemObject.Group, 2, ReadOnlyGraph)

        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)

        Me.CreateBasicMenuItem(EnumMenu.addnode, EnumMenuItemObject.Blank, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)

        Me.CreateBasicMenuItem(EnumMenu.collapseAll, EnumMenuItemObject.Blank, 2, True)
        Me.CreateBasicMenuItem(EnumMenu.ExpandAll, EnumMenuItemObject.Blank, 2, True)
        Me.CreateBasicMenuItem(EnumMenu.group, EnumMenuItemObject.Blank, 2, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.HideBlocks, EnumMenuItemObject.Selection, , True)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.startTestMode, EnumMenuItemObject.Blank, 4, True)
        Me.CreateBasicMenuItem(EnumMenu.RejectTestResult, EnumMenuItemObject.Blank, 4, True)
        Me.CreateBasicMenuItem(EnumMenu.statistics, EnumMenuItemObject.Blank, 4, True)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)

        Me.CreateBasicMenuItem(EnumMenu.addNodeLink, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.addNodeLinkToComponent, EnumMenuItemObject.PrimitiveNode, 6, ReadOnlyGraph)
        ' A PrimitiveNode entry with the same key as the Group setRoot entry; CheckPopupMenuItem
        ' for KNGNode decides its visibility with node-specific rules.
        Me.CreateBasicMenuItem(EnumMenu.setRoot, EnumMenuItemObject.PrimitiveNode, , True)
        Me.CreateBasicMenuItem(EnumMenu.SetAsGroupRoot, EnumMenuItemObject.PrimitiveNode, 2, True)
        Me.CreateBasicMenuItem(EnumMenu.HideBlocks, EnumMenuItemObject.PrimitiveNode, , True)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.impactAnalysis, EnumMenuItemObject.PrimitiveNode, , True)
        Me.CreateBasicMenuItem(EnumMenu.AssociatedDesignMap, EnumMenuItemObject.PrimitiveNode, , True)
        Me.CreateBasicMenuItem(EnumMenu.AddToContainer, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.GroupMyComponent, EnumMenuItemObject.PrimitiveNode, 2, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.deleteFromComponent, EnumMenuItemObject.PrimitiveNode, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)


        Me.CreateBasicMenuItem(EnumMenu.AssignToComponent, EnumMenuItemObject.Selection, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.AssignToGroup, EnumMenuItemObject.Selection, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.DuplicateToComponent, EnumMenuItemObject.Selection, 6, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.DecomposeToComponent, EnumMenuItemObject.Selection, 6, ReadOnlyGraph)

        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.linkSelectedBlock, EnumMenuItemObject.Selection, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.showSelectionInSerachResults, EnumMenuItemObject.Selection, , True)
        Me.CreateBasicMenuItem(EnumMenu.showSelectionInNewWindow, EnumMenuItemObject.Selection, , True)


        Me.CreateBasicMenuItem(EnumMenu.seperater, EnumMenuItemObject.Seperator, , True)
        Me.CreateBasicMenuItem(EnumMenu.SplitNode, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.importParameter, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)

        Me.CreateBasicMenuItem(EnumMenu.importParameterFromText, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.Sync, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.changeNodeType, EnumMenuItemObject.PrimitiveNode, 4, ReadOnlyGraph)
        Me.CreateBasicMenuItem(EnumMenu.openSource, EnumMenuItemObject.PrimitiveNode, , True)
        Me.CreateBasicMenuItem(EnumMenu.EditTag, EnumMenuItemObject.PrimitiveNode, ReadOnlyGraph, True)
        Me.CreateBasicMenuItem(EnumMenu.ReplaceTag, EnumMenuItemObject.PrimitiveNode, ReadOnlyGraph, True)
        Me.CreateBasicMenuItem(EnumMenu.DeleteTag, EnumMenuItemObject.PrimitiveNode, ReadOnlyGraph, True)
        Me.CreateBasicMenuItem(EnumMenu.ShowProperty, EnumMenuItemObject.PrimitiveNode, , True)
    End Sub
    ''' <summary>
    ''' Fills in_popMenu for the owner's current selection and returns True when the strip was
    ''' prepared. It returns False, without building anything, when the catalogue is missing or
    ''' empty or the strip is Nothing. It also returns False when the current object is a
    ''' KNGSelection that is out of date; by then the strip has already been cleared, so it ends up
    ''' empty.
    ''' </summary>
    Public Function SetupPopupMenu(ByVal in_popMenu As ContextMenuStrip, ByVal in_Selection As KNGSelection) As Boolean
        If Me.m_baseMenu Is Nothing Then Return False
        If Me.m_baseMenu.Count = 0 Then Return False
        If in_popMenu Is Nothing Then Return False
        ' The strip is emptied before anything else, so items from the previous popup never linger
        ' even on the early-return path below.
        in_popMenu.Items.Clear()
        Dim i As Integer
        ' The menu kind comes from the runtime type of CurrentObject. Nothing maps to the
        ' blank-area menu, and the type tests run in order, so an object matching several tests
        ' gets the first one that matches.
        Dim obj As Object = in_Selection.CurrentObject

        Dim menuType As EnumMenuItemObject

        If obj Is Nothing Then
            menuType = EnumMenuItemObject.Blank
        ElseIf TypeOf obj Is KNGGroup Then
            menuType = EnumMenuItemObject.Group
        ElseIf TypeOf obj Is KNGNode Then
            menuType = EnumMenuItemObject.PrimitiveNode
        ElseIf TypeOf obj Is KNGLink Then
            menuType = EnumMenuItemObject.Link
        ElseIf TypeOf obj Is KNGSelection Then
            menuType = EnumMenuItemObject.Selection
            ' An out-of-date multi-selection shows no menu at all, rather than a partial one.
            If in_Selection.OutOfDate Then Return False
        End If

        Dim menu As KNGMenuItem
        Dim checked As Boolean
        ' Seperator remembers that at least one separator entry has been passed since the last
        ' shown item. isFirst stays True until the first item is added, so leading separators are
        ' dropped and trailing ones are never emitted. Trace of [sep, A hidden, sep, B shown, sep,
        ' C shown, sep]: B is added as the first item with the pending separator discarded, C is
        ' added after one separator, and the final sep is never flushed, giving B, separator, C.
        Dim Seperator As KNGMenuItem = Nothing
        Dim isFirst As Boolean = True
        ' The catalogue is walked in creation order, so popup order follows the order of calls in
        ' CreateBaseMenu.
        For i = 0 To m_baseMenu.Count - 1


            menu = CType(m_baseMenu.Item(i), KNGMenuItem)
            ' The graph-mode filter runs before the object check, so an item rejected here is
            ' neither checked nor allowed to mark a pending separator.
            If (CheckModeMenus(CType(m_baseMenu.Item(i), KNGMenuItem))) Then
                checked = False
                'For the popup menu only. if the current menu is the save as current...
                If (menu.MenuItemObject = EnumMenuItemObject.Selection) Then
                    checked = CheckPopupMenuItem(menu, in_Selection)
                ElseIf menu.MenuItemObject = EnumMenuItemObject.Seperator Then
                    Seperator = menu
                Else
                    ' Other entries are considered only when their kind equals the current
                    ' object's kind. obj is cast to that kind before being passed, and for the
                    ' blank area there is no object, so the parameterless overload is used.
                    If menuType = menu.MenuItemObject Then
                        Select Case menuType
                            Case EnumMenuItemObject.Blank
                                checked = Me.CheckPopupMenuItem(menu)
                            Case EnumMenuItemObject.Group
                                Dim objG As KNGGroup = CType(obj, KNGGroup)
                                checked = CheckPopupMenuItem(menu, objG)
                            Case EnumMenuItemObject.Link
                                Dim oLink As KNGLink = CType(obj, KNGLink)
                                checked = CheckPopupMenuItem(menu, oLink)
                            Case EnumMenuItemObject.PrimitiveNode
                                Dim oNode As KNGNode = CType(obj, KNGNode)
                                checked = CheckPopupMenuItem(menu, oNode)
                        End Select
                    End If
                End If
                ' A shown item flushes a pending separator only if something was added before it.
                ' Several catalogue separators in a row therefore still produce a single
                ' ToolStripSeparator.
                If checked Then
                    If isFirst Then
                        Seperator = Nothing
                        isFirst = False
                    Else
                        If Not Seperator Is Nothing Then in_popMenu.Items.Add(New ToolStripSeparator)
                    End If

                    in_popMenu.Items.Add(menu)
                    Seperator = Nothing
                End If

            End If

        Next
        ' After the catalogue items, custom commands supplied by the object's design-map node or
        ' its KNLink are appended. A separator is placed before them only when the strip already
        ' holds something.
        Select Case menuType
            Case EnumMenuItemObject.PrimitiveNode, EnumMenuItemObject.Group
                Dim gnode As KNGNode = CType(obj, KNGNode)
                If Not gnode.DesignMapNode Is Nothing Then
                    Dim arList As ArrayList = gnode.DesignMapNode.CustomCommands
                    If Not arList Is Nothing AndAlso arList.Count > 0 Then
                        If in_popMenu.Items.Count > 0 Then in_popMenu.Items.Add(New ToolStripSeparator)
                        ' The type of the first element decides how the whole list is treated.
                        ' ToolStripItem entries are added as they are; otherwise every entry is
                        ' read as a KNNameValue.
                        If TypeOf arList.Item(0) Is ToolStripItem Then
                            Dim item As ToolStripItem
                            For Each item In arList
                                in_popMenu.Items.Add(item)
                            Next
                        Else
                            Dim nv As KNNameValue
                            For Each nv In arList
                                ' Each name/value pair becomes a new item whose Key is the value
                                ' converted to Integer and whose text is the name.
                                ' AppendMenuItemsNode_Click later finds the command again by
                                ' matching that text.
                                Dim popItem As New KNGMenuItem(CInt(nv.Value), nv.Name)
                                AddHandler popItem.Click, AddressOf Me.AppendMenuItemsNode_Click
                                in_popMenu.Items.Add(popItem)
                            Next
                        End If
                    End If
                End If
            Case EnumMenuItemObject.Link
                'In case that user collapsed a link set, or expanded a link set.
                Dim oLink As KNGLink = CType(obj, KNGLink)
                ' Link commands are offered only when the link has a KNLink and its MapLinkSet is
                ' empty.
                If Not oLink.KNLink Is Nothing AndAlso oLink.MapLinkSet.Count = 0 Then
                    Dim arList As ArrayList = oLink.KNLink.CustomCommands
                    If Not arList Is Nothing AndAlso arList.Count > 0 Then
                        If in_popMenu.Items.Count > 0 Then in_popMenu.Items.Add(New ToolStripSeparator)
                        If TypeOf arList.Item(0) Is ToolStripItem Then
                            Dim item As ToolStripItem
                            For Each item In arList
                                in_popMenu.Items.Add(item)
                            Next
                        Else
                            Dim nv As KNNameValue
                            For Each nv In arList
                                Dim popItem As New KNGMenuItem(CInt(nv.Value), nv.Name)
                                AddHandler popItem.Click, AddressOf Me.AppendMenuItemsLink_Click
                                in_popMenu.Items.Add(popItem)
                            Next
                        End If
                    End If
                End If
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Runs a custom command for the currently selected node. The clicked item's text is matched
    ''' against the node's CustomCommands names, and the match sends the item's Key, as a string, to
    ''' DoCommand. If the selection is no longer a KNGNode, or the node has no design-map node or
    ''' command list, nothing happens.
    ''' </summary>
    Private Sub AppendMenuItemsNode_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim menu As KNGMenuItem = CType(sender, KNGMenuItem)
        If Not menu Is Nothing Then
            If TypeOf m_ObteNix.Selection.CurrentObject Is KNGNode Then
                Dim node As KNGNode = CType(m_ObteNix.Selection.CurrentObject, KNGNode)
                Dim gnode As KNDesignMapNode = node.DesignMapNode
                If Not gnode Is Nothing AndAlso Not gnode.CustomCommands Is Nothing Then
                    Dim nv As KNNameValue
                    For Each nv In gnode.CustomCommands
                        ' DoCommand runs once per entry whose name matches, so two commands
                        ' sharing a name make one click run the command twice.
                        If nv.Name = menu.Text Then
                            gnode.DoCommand(CStr(menu.Key))
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    Private Sub AppendMenuItemsLink_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim menu As KNGMenuItem = CType(sender, KNGMenuItem)
        If Not menu Is Nothing Then
            If TypeOf m_ObteNix.Selection.CurrentObject Is KNGLink Then
                Dim node As KNGLink = CType(m_ObteNix.Selection.CurrentObject, KNGLink)
                Dim gLink As KNLink = node.KNLink
                If Not gLink Is Nothing AndAlso Not gLink.CustomCommands Is Nothing Then
                    Dim nv As KNNameValue
                    For Each nv In gLink.CustomCommands
                        If nv.Name = menu.Text Then
                            gLink.DoCommand(CStr(menu.Key))
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Graph-mode filter applied to every catalogue entry, separators included. Each mode either
    ''' lists the keys it allows, allows everything, allows one key, or allows nothing. Modes not
    ''' named below fall to Case Else and hide every item except the key tested first.
    ''' </summary>
    Private Function CheckModeMenus(ByVal in_menuItem As KNGMenuItem) As Boolean
        ' This key is accepted before the mode is looked at, so it passes in every graph mode.
        If 18000 = in_menuItem.Key Then Return True
        Select Case m_ObteNix.GraphMode
            Case EnumGraphMode.ImpactAnalysisMode
                Select Case in_menuItem.Key
                    Case 10001, 10002, 10004, 10012, 10108, 11102, 11213, 17102, 17103
                        Return True
                    Case Else
                        Return False
                End Select
            Case EnumGraphMode.TestMode
                Select Case in_menuItem.Key
                    Case 10001, 10004, 10012, 17102, 17103
                        Return True
                    Case Else
                        Return True
                End Select
            Case EnumGraphMode.ReadOnlyMode, EnumGraphMode.ViewOnlyMode
                Select Case in_menuItem.Key
                    Case 10001, 10002, 10003, 10004, 10009, 10014, 10015, 10016, 10110, 10100, 10108, 11213, 11102, 12001, 12003, 12004, 12007, 12008, 17003, 17102, 17103
                        Return True
                    Case Else
                        Return False
                End Select
            Case EnumGraphMode.WaitForApplicationLinkerMode, EnumGraphMode.WaitForSetStatus
                Return False
            Case EnumGraphMode.DesignMode
                Return True
            Case EnumGraphMode.OutlineMode
                Return (in_menuItem.Key = 10002)
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Caption-based submenu builder. The caption "-" produces a ToolStripSeparator and returns
    ''' Nothing, so a caller that uses the returned item, for example to set Checked, must not pass
    ''' "-".
    ''' </summary>
    Private Function AppendPopupMenuItem(ByVal in_Caption As String, ByVal in_parentsMenu As KNGMenuItem, ByVal in_delegate As EventHandler, Optional ByVal in_enabled As Boolean = True) As KNGMenuItem
        If in_Caption = "-" Then
            in_parentsMenu.Items.Add(New ToolStripSeparator)
            Return Nothing
        End If
        Dim m_item As New KNGMenuItem(in_Caption)
        m_item.Enabled = in_enabled
        AddHandler m_item.Click, in_delegate
        in_parentsMenu.Items.Add(m_item)
        Return m_item
    End Function
    ''' <summary>
    ''' Key-based overload. EnumMenu.seperater produces a separator and returns Nothing; any other
    ''' key builds a KNGMenuItem from the key alone, with the given handler attached.
    ''' </summary>
    Private Function AppendPopupMenuItem(ByVal in_Id As EnumMenu, ByVal in_parentsMenu As KNGMenuItem, ByVal in_delegate As EventHandler) As KNGMenuItem
        If in_Id = EnumMenu.seperater Then
            in_parentsMenu.Items.Add(New ToolStripSeparator)
            Return Nothing
        End If
        Dim m_item As New KNGMenuItem(in_Id)
        AddHandler m_item.Click, in_delegate
        in_parentsMenu.Items.Add(m_item)
        Return m_item
    End Function
    ''' <summary>
    ''' Visibility rules for a primitive node's items. Returning True shows the item; several cases
    ''' also rebuild the item's submenu as a side effect, which is why this check must run on each
    ''' popup. Cases that finish without a Return fall through to the final Return True, as setRoot,
    ''' openSource, deleteFromComponent and openAssociatedDesignMap do once their guards pass.
    ''' </summary>
    Private Function CheckPopupMenuItem(ByVal in_MenuItem As KNGMenuItem, ByVal in_Node As KNGNode) As Boolean

        'FLN_TestMode NodeSet status
        If Not in_Node.UptoDate And Not (in_MenuItem.Key = EnumMenu.AssociatedDesignMap) Then
            Return False
        End If
        ' Rejected before this point: any item other than AssociatedDesignMap while the node is
        ' not up to date.
        Select Case in_MenuItem.Key
            Case CInt(EnumMenu.HideBlocks)
                If in_Node.OnlyForView Then
                    Return False
                Else
                    Return True
                End If
            Case CInt(EnumMenu.ShowProperty)
                Return True
            ' The impact-analysis submenu is rebuilt only when the node's type is primitive and
            ' the owner is not testing; in every other case the item is hidden.
            Case EnumMenu.impactAnalysis
                If m_ObteNix.IsTesting Then
                    Return False
                End If
                'FLN_TestMode
                If Not in_Node.UptoDate Then Return False
                If in_Node.KNNode.NodeType.IsPrimitive Then
                    Me.CreateImpactAnaLysisMenu(in_MenuItem)
                    Return True
                Else
                    Return False
                End If
            ' A node type change is offered only when the node is not view-only, is owned and has
            ' a primitive type. In that case the submenu lists the primitive types with the
            ' current one checked.
            Case CInt(EnumMenu.changeNodeType)
                'Avoid change node type in testmode.
                If in_Node.OnlyForView Then
                    Return False
                ElseIf Not in_Node.BeenOwned Then
                    'FLN_NEXT_0.0.0.6 2005/12/19 Disable changing nodetype when it is out of synch with legacy.
                    Return False
                ElseIf Not in_Node.KNNode.NodeType.IsPrimitive Then
                    Return False
                Else
                    Me.CreateChangeNodeTypeList(in_Node.KNNode.NodeType, in_MenuItem)

                    Return True
                End If
            Case EnumMenu.GroupMyComponent
                If in_Node.OnlyForView Then
                    Return False
                End If
                If Not in_Node.Group Is Nothing AndAlso in_Node.Group.CanGroup Then
                    Return True
                End If
                Return False
            Case EnumMenu.importParameter
                If in_Node.OnlyForView Then
                    Return False
                End If
                If Not in_Node.KNNode.NodeType.IsPrimitive Then
                    Return False
                End If

                If in_Node.BeenOwned = False Then
                    Return False
                End If
                If in_Node.DesignMapNode.InLinks.Count = 0 Then Return False

                Return True
            ' The text-import test runs in order. The type must use text and parse it, and the
            ' displayed text must not be empty. A node with a foreign owner then passes at once.
            ' Any other node must be owned and must accept AllowParseText.
            Case EnumMenu.importParameterFromText
                If in_Node.OnlyForView Then
                    Return False
                End If
                If Not in_Node.KNNode.NodeType.UseText Then
                    Return False
                ElseIf Not in_Node.KNNode.NodeType.ParseText Then
                    Return False
                ElseIf in_Node.KNNode.DisplayText = "" Then
                    Return False
                ElseIf in_Node.KNNode.IsOwnerForeign Then
                    Return True
                ElseIf Not in_Node.BeenOwned Then
                    Return False
                ElseIf Not in_Node.KNNode.AllowParseText(in_Node.KNNode) Then
                    Return False
                Else
                    Return True
                End If
            ' setRoot is hidden for view-only nodes, for the design map's automatic root, for
            ' nodes inside a visible group, and while ManualEdit is on. Otherwise control reaches
            ' the final Return True.
            Case EnumMenu.setRoot
                If in_Node.OnlyForView Then
                    Return False
                End If
                If in_Node.ID = m_ObteNix.DesignMap.AutomaticRoot Then Return False
                If Not in_Node.VisibleGroup Is Nothing Then
                    Return False
                End If
                If in_Node.ObteNix.ManualEdit Then Return False
            ' Shown only for a node inside a visible group that is not already that group's root.
            ' A group with no root at all also shows it.
            Case EnumMenu.SetAsGroupRoot
                'Place set root menu in a submenu.
                If in_Node.VisibleGroup Is Nothing Then
                    Return False
                ElseIf Not in_Node.Group.Root Is Nothing Then
                    If in_Node.Group.Root.ID = in_Node.ID Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            Case EnumMenu.openOwner
                If in_Node.KNNode.IsOwnerForeign Then
                    Return False
                ElseIf in_Node.BeenOwned Then
                    Return False
                Else
                    Return True
                End If
            ' openSource needs a legacy object with a document. While the legacy object is in test
            ' mode, that document must also be a test document; if those checks pass, control
            ' falls through to the final Return True.
            Case EnumMenu.openSource
                If in_Node.DesignMapNode.LegacyObject Is Nothing Then Return False
                If in_Node.DesignMapNode.LegacyObject.Document Is Nothing Then Return False
                If in_Node.DesignMapNode.LegacyObject.IsTestMode And Not in_Node.DesignMapNode.LegacyObject.Document.IsTestDocument Then Return False


            Case EnumMenu.Sync
                If in_Node.DesignMapNode.LegacyObject Is Nothing Then Return False
                If in_Node.DesignMapNode.LegacyObject.LegacyObjectType Is Nothing Then Return False
                If (in_Node.DesignMapNode.IsOutOfSync) Then
                    Return True
                ElseIf (m_ObteNix.IsTesting) Then
                    Return True
                Else
                    Return False
                End If

            ' For a group node the design-map node chain must lead to a component node type. The
            ' result then depends on CreateAssociatedDesignMapMenu, which also fills the submenu.
            Case EnumMenu.AssociatedDesignMap
                If in_Node.IsGroup Then
                    If in_Node.DesignMapNode Is Nothing OrElse _
                        in_Node.DesignMapNode.KNNode Is Nothing OrElse _
                        in_Node.DesignMapNode.KNNode.NodeType Is Nothing OrElse _
                        Not in_Node.DesignMapNode.KNNode.NodeType.IsComponent Then
                        Return False
                    End If
                End If

                'if it has never been owned, we still need to invite it..
                Return Me.CreateAssociatedDesignMapMenu(in_MenuItem, in_Node)
            Case EnumMenu.showSelectionInNewWindow
                Return True
            ' The add-link submenu is rebuilt with the primitive node types that are not
            ' viewer-only, and the item is shown for any node that is not view-only.
            Case EnumMenu.addNodeLink
                'Disable add links from menu in test mode.
                If in_Node.OnlyForView Then Return False

                Me.CreateLinkNodeTypeList(in_MenuItem)
                Return True

            Case EnumMenu.deleteFromComponent
                If in_Node.OnlyForView Then Return False

                If in_Node.Group Is Nothing Then Return False
                If TypeOf in_Node.VisibleGroup Is KNGCommonPractices Then Return False
                If Not TypeOf in_Node.VisibleGroup Is KNGGroup Then Return False

            ' Splitting is allowed only for a node that is not view-only, whose type does not
            ' parse text, is primitive, and which has no group.
            Case EnumMenu.SplitNode
                'Disable split noed in test mode.
                If in_Node.OnlyForView Then Return False
                If in_Node.KNNode.NodeType.ParseText Then
                    'This could be a text block
                    Return False
                ElseIf Not in_Node.KNNode.NodeType.IsPrimitive Then
                    Return False
                ElseIf Not in_Node.Group Is Nothing Then
                    Return False
                Else
                    Return True
                End If

            Case EnumMenu.ShowProperty
                'Disable show property in test mode
                If in_Node.OnlyForView Then Return False
                If m_ObteNix.IsTesting Then Return False
                Return False

            ' AddToContainer requires, in order: the node is not view-only, the owner is not
            ' testing, the mode is not ViewOnlyMode, a design-map node and KNNode exist, the short
            ' text is not empty, and the revision is at least 1.
            Case EnumMenu.AddToContainer
                'Disable these functions no test mode.
                If in_Node.OnlyForView Then
                    Return False
                End If
                If m_ObteNix.IsTesting Then
                    Return False
                End If
                If m_ObteNix.GraphMode = EnumGraphMode.ViewOnlyMode Then
                    Return False
                End If


                If in_Node.DesignMapNode Is Nothing Then
                    Return False
                End If
                If in_Node.KNNode Is Nothing Then
                    Return False
                End If
                If in_Node.KNNode.ShortText = "" Then
                    Return False
                End If
                ' A revision of 0 or less hides the item; for example Revision 0 fails here while
                ' Revision 1 passes.
                If in_Node.DesignMapNode.Revision < 1 Then
                    Return False
                End If
                Return True

            Case EnumMenu.openAssociatedDesignMap

            Case Else
                Return False
        End Select
        Return True

    End Function

    ''' <summary>
    ''' Handles node items that act directly on the selected node. Items whose real actions live in
    ''' their submenus, such as addNodeLink, have their own handlers. Nothing happens unless the
    ''' current selection is still a KNGNode when the click arrives.
    ''' </summary>
    Private Sub MenuItemsPrimitiveNode_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, KNGMenuItem)
        If TypeOf m_ObteNix.Selection.CurrentObject Is KNGNode Then
            Dim node As KNGNode = CType(m_ObteNix.Selection.CurrentObject, KNGNode)
            Select Case item.Key
                ' These keys are matched with an empty branch, so a click on them does nothing in
                ' this handler.
                Case EnumMenu.addNodeLink, EnumMenu.transferOwnerShip, EnumMenu.CreateDesignMap, EnumMenu.openAssociatedDesignMap, EnumMenu.showSelectionInNewWindow
                Case EnumMenu.ShowProperty
                    m_ObteNix.DisplayPropertyPage(node, True)
                Case EnumMenu.HideBlocks
                    m_ObteNix.EnforceHiddenSelectedBlocks()
                Case EnumMenu.GroupMyComponent
                    m_ObteNix.Grouped(node.Group)
                Case EnumMenu.importParameter
                    m_ObteNix.ImportParameter(node)
                Case EnumMenu.importParameterFromText
                    m_ObteNix.ImportParameterFromText(node)

                Case EnumMenu.setRoot
                    m_ObteNix.SetRoot(node)
                Case EnumMenu.SetAsGroupRoot
                    m_ObteNix.SetGroupRoot(node)

                Case EnumMenu.openOwner
                    m_ObteNix.OpenOwner(node)
                Case EnumMenu.openSource
                    m_ObteNix.OpenSource(node.DesignMapNode)
                Case EnumMenu.SplitNode
                    m_ObteNix.SplitNode(node)
                Case EnumMenu.AddToContainer
                    m_ObteNix.AddToContainer(node)
                Case EnumMenu.deleteFromComponent
                    m_ObteNix.DeleteFromComponent(node)
                Case EnumMenu.Sync
                    m_ObteNix.Sychronize(node)
            End Select
        End If
    End Sub
    '============================
    ' Main Menu: IA Menu
    ' Submenu: 
    ' Menu:showWhoIAffect - Show who I affect --> showWhoIAffect 
    ' ShowWhoaffectsMe - What affect me --> ShowWhoAffectsMe
    ' Show All -> All
    '============================

    Private Sub CreateImpactAnaLysisMenu(ByVal in_ParentsItem As KNGMenuItem)
        ' The submenu is cleared on every build so repeated popups do not pile up duplicate
        ' entries. The two highlight entries are always added first.
        in_ParentsItem.Items.Clear()
        AppendPopupMenuItem(EnumMenu.highlightWhoAffectsMe, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)
        AppendPopupMenuItem(EnumMenu.highlightWhoIAffect, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)

        ' addedSeperator becomes False for a browser map or a design map with no project. That
        ' suppresses the separator and the two show entries, and lets the filter loop add its own
        ' separator. Browser-map trace: highlight, highlight, separator, then one entry per filter
        ' name.
        Dim addedSeperator As Boolean = True
        If Not m_ObteNix.DesignMap Is Nothing AndAlso _
                ((m_ObteNix.DesignMap.IsBrowserMap) Or _
                (m_ObteNix.DesignMap.Project Is Nothing)) Then
            ' In case that we are browsing CHF in single mode, or the dm belongs to the project that is not opened yet. 
            ' Then we disable the menu "show ..."
            addedSeperator = False
        End If

        ' The show entries appear only when not testing and addedSeperator is still True, and they
        ' come after a separator.
        If Not m_ObteNix.IsTesting And addedSeperator Then
            AppendPopupMenuItem("-", in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)
            AppendPopupMenuItem(EnumMenu.showWhoAffectsMe, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)
            AppendPopupMenuItem(EnumMenu.showWhoIAffect, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)
        End If

        ' Show relatives for each max filter
        Dim seperatorAdded As Boolean = addedSeperator
        ' One entry per filter from the system filter set, captioned with the filter's name. At
        ' most one separator is added before them, and only when none was added above.
        Dim filter As KNFilter
        For Each filter In PublicShare.g_system.GetFilters.Filters
            If Not seperatorAdded Then
                seperatorAdded = True
                AppendPopupMenuItem(EnumMenu.seperater, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)
            End If
            AppendPopupMenuItem(filter.Name, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ImpacAnalysis_Click)
        Next
    End Sub
    ''' <summary>
    ''' Dispatches the impact-analysis submenu clicks for the currently selected node. Keys not
    ''' listed fall to Case Else, which runs the customised analysis named by the item's text,
    ''' matching the filter captions added in CreateImpactAnaLysisMenu. ImpacAnalysis_All passes an
    ''' empty name instead.
    ''' </summary>
    Private Sub MenuItemsPrimitiveNode_ImpacAnalysis_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, ToolStripMenuItem)


        If TypeOf m_ObteNix.Selection.CurrentObject Is KNGNode Then
            Dim node As KNGNode = CType(m_ObteNix.Selection.CurrentObject, KNGNode)
            Select Case item.Key
                Case EnumMenu.highlightWhoAffectsMe
                    m_ObteNix.HighlightWhoAffectsMe(node)
                Case EnumMenu.highlightWhoIAffect
                    m_ObteNix.HighlightWhoIAffect(node)
                Case EnumMenu.showWhoAffectsMe
                    m_ObteNix.ShowWhoAffectsMe(node)
                Case EnumMenu.showWhoIAffect
                    m_ObteNix.ShowWhoIAffect(node)
                Case EnumMenu.ImpacAnalysis_All
                    m_ObteNix.ShowCustomelizedAnalysis(node, "")
                Case Else
                    m_ObteNix.ShowCustomelizedAnalysis(node, item.Text)
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the add-link submenu with the display name of each primitive node type that is not
    ''' viewer-only. Nothing entries in the type list are skipped.
    ''' </summary>
    Private Sub CreateLinkNodeTypeList(ByVal in_ParentsItem As KNGMenuItem)
        in_ParentsItem.Items.Clear() 'Add node links
        Dim nType As KNNodeType
        For Each nType In PublicShare.g_nodeTypes
            If Not nType Is Nothing AndAlso (nType.IsPrimitive And Not nType.IsForViewerOnly) Then
                Dim item As KNGMenuItem = AppendPopupMenuItem(nType.DisplayName, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_AddLink_Click)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The clicked caption is the node type's display name, and PlaceBlockAndLink receives it as
    ''' the type to place.
    ''' </summary>
    Private Sub MenuItemsPrimitiveNode_AddLink_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        m_ObteNix.PlaceBlockAndLink(item.Text, False)

        item = Nothing

    End Sub
    '=======================================================        
    ' if it has never been owned, we still need to invite it..
    Private Function CreateAssociatedDesignMapMenu(ByVal in_ParentsItem As KNGMenuItem, ByVal in_Gnode As KNGNode) As Boolean
        ' Clearing first makes the submenu reflect only the current node. A design map without a
        ' project returns False, so the AssociatedDesignMap item is hidden.
        in_ParentsItem.Items.Clear()
        'Avoid there're a lot of *.opt files can not be found.
        If m_ObteNix.DesignMap.Project Is Nothing Then
            Return False
        End If
        'FLN_BROWSER_NETWORK
        If m_ObteNix.DesignMap.IsBrowserMap Then
            ' In a browser map, openOwner is offered only when the node's owner is not the
            ' project's system map. openAssociatedDesignMap is always offered in this branch, and
            ' the function returns before the ownership check further down.
            If in_Gnode.KNNode.OwnerID <> m_ObteNix.DesignMap.Project.GetSystemMapID Then
                AppendPopupMenuItem(EnumMenu.openOwner, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)
            End If
            AppendPopupMenuItem(EnumMenu.openAssociatedDesignMap, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)

            Return True

        ElseIf TypeOf in_Gnode Is ViewOnlyGroup Then
            ' A ViewOnlyGroup gets only openOwner and returns at once.
            AppendPopupMenuItem(EnumMenu.openOwner, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)
            Return True

        ElseIf in_Gnode.UptoDate Then
            ' Up-to-date nodes get CreateDesignMap when not testing, openAssociatedDesignMap
            ' always, and transferOwnerShip when not testing, when the node can transfer ownership
            ' and the owner is not read-only.
            If Not m_ObteNix.IsTesting Then
                AppendPopupMenuItem(EnumMenu.CreateDesignMap, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)
            End If
            ' if it has been uptodate, then we can have the following choices
            AppendPopupMenuItem(EnumMenu.openAssociatedDesignMap, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)
            If Not m_ObteNix.IsTesting Then
                If in_Gnode.CanTransferOwerShip AndAlso Not m_ObteNix.IsReadOnly Then
                    AppendPopupMenuItem(EnumMenu.transferOwnerShip, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)
                End If
            End If
        End If
        'Avoid that the ts file will be created.
        If (Not in_Gnode.BeenOwned) Then
            'fln00039
            If in_Gnode.KNNode.OwnerID <> m_ObteNix.DesignMap.Project.GetSystemMapID Then
                ' A node that was never owned also gets openOwner, unless its owner is the system
                ' map. The function returns True even when no entry was added, for example for an
                ' owned node that is out of date, so the item can show with an empty submenu.
                Dim item As KNGMenuItem = AppendPopupMenuItem(EnumMenu.openOwner, in_ParentsItem, AddressOf Me.MenuItems_AssociateDM_Click)
            End If
        End If
        ' For all other cases, it can be only openOwner or createDesigniMap

        ' the only way to invite it is via transfer

        Return True
    End Function
    ''' <summary>
    ''' ViewOnlyGroup is tested before KNGNode, so such a selection only reaches the branch that
    ''' opens its owner, and only for key 10003. For a node selection the listed numeric keys have
    ''' empty branches; the named keys call the matching ObteNix operation.
    ''' </summary>
    Private Sub MenuItems_AssociateDM_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, ToolStripMenuItem)
        If TypeOf m_ObteNix.Selection.CurrentObject Is ViewOnlyGroup Then
            If 10003 = item.Key Then
                Dim gNode As ViewOnlyGroup = CType(m_ObteNix.Selection.CurrentObject, ViewOnlyGroup)
                m_ObteNix.OpenOwner(gNode)
            End If
        ElseIf TypeOf m_ObteNix.Selection.CurrentObject Is KNGNode Then
            Dim node As KNGNode = CType(m_ObteNix.Selection.CurrentObject, KNGNode)
            Select Case item.Key
                Case 10004
                Case 10005
                Case 10006
                Case EnumMenu.CreateDesignMap
                    m_ObteNix.CreateNewDesignmap()
                Case EnumMenu.openAssociatedDesignMap
                    m_ObteNix.OpenAssociatedDM(node)

                Case EnumMenu.openOwner
                    m_ObteNix.OpenOwner(node)
                Case EnumMenu.transferOwnerShip
                    m_ObteNix.TransferOwnerShip(node)
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the change-type submenu with the primitive node types that are not viewer-only,
    ''' captioned with their display names.
    ''' </summary>
    Private Sub CreateChangeNodeTypeList(ByVal in_NodeType As KNNodeType, ByVal in_ParentsItem As KNGMenuItem)
        in_ParentsItem.Items.Clear()
        Dim nType As KNNodeType
        For Each nType In PublicShare.g_nodeTypes
            If Not nType Is Nothing AndAlso (nType.IsPrimitive And Not nType.IsForViewerOnly) Then
                Dim item As KNGMenuItem = AppendPopupMenuItem(nType.DisplayName, in_ParentsItem, AddressOf Me.MenuItemsPrimitiveNode_ChangeNodeType_Click)
                ' The node's current type is marked by comparing IDs, so exactly the entry with
                ' the same ID shows a check mark.
                If nType.ID = in_NodeType.ID Then
                    item.Checked = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' The clicked caption, a node type display name, is passed to ChangeNodeType for the node that
    ''' is selected at click time.
    ''' </summary>
    Private Sub MenuItemsPrimitiveNode_ChangeNodeType_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        If TypeOf m_ObteNix.Selection.CurrentObject Is KNGNode Then
            Dim node As KNGNode = CType(m_ObteNix.Selection.CurrentObject, KNGNode)
            m_ObteNix.ChangeNodeType(node, item.Text)
        End If
    End Sub
    '==============================================================
    ' Primitive link

    'Return false if you don't want to show it
    'Return true if you finish it for what ever thing
    Private Function CheckPopupMenuItem(ByVal in_MenuItem As KNGMenuItem, ByVal in_Link As KNGLink) As Boolean
        ' With On Error Resume Next, an exception raised in any statement below does not
        ' propagate; execution resumes at the following statement, and a function that then
        ' reaches its end without a Return gives False.
        On Error Resume Next
        Select Case in_MenuItem.Key

            Case EnumMenu.switchLinkDirection
                If in_Link.OnlyForView Then
                    Return False
                ElseIf in_Link.KNLink Is Nothing Then
                    Return False
                ElseIf in_Link.KNLink.LinkType Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            Case EnumMenu.changeLinkAttributes
                If in_Link.OnlyForView Then
                    Return False
                ElseIf in_Link.KNLink Is Nothing Then
                    Return False
                ElseIf in_Link.KNLink.CustomStatuses.Count = 0 AndAlso in_Link.KNLink.LinkType IsNot Nothing AndAlso in_Link.KNLink.LinkType.CustomStatuses.Count = 0 Then
                    Return False
                Else
                    Return True
                End If
            Case EnumMenu.changeLinkType
                If in_Link.OnlyForView Then
                    Return False
                ElseIf in_Link.KNLink Is Nothing Then
                    Return False
                Else
                    Me.CreateChangeLinkTypeList(in_MenuItem, in_Link)
                    Return True
                End If
            Case EnumMenu.changeLinkShape
                ' Shape changes are offered only in ManualEdit and only for links outside a
                ' visible group. In that case the shape submenu is rebuilt with the current style
                ' checked.
                If m_ObteNix.ManualEdit AndAlso in_Link.VisibleGroup Is Nothing Then
                    Me.CreateChangeLinkShapeList(in_MenuItem, in_Link)
                    Return True
                Else
                    Return False
                End If

            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' Only switchLinkDirection and changeLinkAttributes act here; the type and shape items act
    ''' through their submenu handlers. Each branch confirms the current selection is still a
    ''' KNGLink before using it.
    ''' </summary>
    Private Sub MenuItemsLink_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, KNGMenuItem)
        Select Case item.Key
            Case EnumMenu.switchLinkDirection
                If Not TypeOf m_ObteNix.Selection.CurrentObject Is KNGLink Then
                    Return
                End If
                Dim alink As KNGLink = CType(m_ObteNix.Selection.CurrentObject, KNGLink)
                m_ObteNix.SwitchLinkDirection(alink)
            Case EnumMenu.changeLinkAttributes
                If TypeOf m_ObteNix.Selection.CurrentObject Is KNGLink Then
                    Dim alink As KNGLink = CType(m_ObteNix.Selection.CurrentObject, KNGLink)
                    m_ObteNix.SetLinkAttributesDlg(alink)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The offered link types come from those valid between the origin node's type and the
    ''' destination node's type, skipping viewer-only types. The current type is checked by
    ''' comparing names.
    ''' </summary>
    Private Sub CreateChangeLinkTypeList(ByVal in_ParentsItem As KNGMenuItem, ByVal in_Link As KNGLink)
        in_ParentsItem.Items.Clear()
        Dim nType As KNLinkType
        Dim node1 As KNGNode = in_Link.Org
        Dim node2 As KNGNode = in_Link.Dst


        For Each nType In PublicShare.g_linkTypes.GetLinkTypesForNodeType(node1.KNNode.NodeType, node2.KNNode.NodeType)
            If Not nType Is Nothing AndAlso Not nType.IsForViewerOnly Then
                Dim item As KNGMenuItem = AppendPopupMenuItem(nType.Name, in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkType_Click)
                If nType.Name = in_Link.KNLink.LinkType.Name Then
                    item.Checked = True
                End If
            End If
        Next
    End Sub
    Private Sub MenuItemsLink_ChangeLinkType_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        If TypeOf m_ObteNix.Selection.CurrentObject Is KNGLink Then
            Dim alink As KNGLink = CType(m_ObteNix.Selection.CurrentObject, KNGLink)
            ' The chosen type is validated against the link before changing it. On success the
            ' link is reselected and the design map is marked changed; otherwise message 20801 is
            ' shown with the type name and the texts of both end nodes.
            If alink.CanChangeLinkTypeTo(PublicShare.g_linkTypes(item.Text)) Then
                m_ObteNix.ChangeLinkType(alink, item.Text)
                m_ObteNix.Selection.SetSelection(alink)
                m_ObteNix.DesignMapChanged = True
            Else
                PublicShare.KNMsgBox(20801, item.Text, alink.Org.Text, alink.Dst.Text)
            End If
        End If
        item = Nothing
    End Sub
    Private Sub CreateChangeLinkShapeList(ByVal in_ParentsItem As KNGMenuItem, ByVal in_Link As KNGLink)
        in_ParentsItem.Items.Clear()
        'CreateLinkShapeList

        Me.AppendPopupMenuItem("Direct", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click)
        ' The chained Checked assignment relies on AppendPopupMenuItem returning the item for any
        ' caption other than "-". "Direct" is never marked, because the handler maps it to
        ' Polyline; after choosing Direct, the Polyline entry is the one shown checked.
        Me.AppendPopupMenuItem("Bezier", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.Bezier)
        Me.AppendPopupMenuItem("Polyline", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.Polyline)
        Me.AppendPopupMenuItem("Spline", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.Spline)
        Me.AppendPopupMenuItem("HV", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.HV)
        Me.AppendPopupMenuItem("HVH", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.HVH)
        Me.AppendPopupMenuItem("HVHV", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.HVHV)

        Me.AppendPopupMenuItem("VH", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.VH)
        Me.AppendPopupMenuItem("VHV", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.VHV)
        Me.AppendPopupMenuItem("VHVH", in_ParentsItem, AddressOf Me.MenuItemsLink_ChangeLinkShape_Click).Checked = (in_Link.Line.Style = LineStyle.VHVH)

    End Sub
    ''' <summary>
    ''' Maps the clicked caption to a line style on the link selected at click time. Any caption
    ''' matching no case leaves the style unchanged, but the link is still reselected.
    ''' </summary>
    Private Sub MenuItemsLink_ChangeLinkShape_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        If TypeOf m_ObteNix.Selection.CurrentObject Is KNGLink Then
            Dim alink As KNGLink = CType(m_ObteNix.Selection.CurrentObject, KNGLink)
            Select Case item.Text
                ' Direct uses the Polyline style and also clears the link's intermediate points.
                ' That cleared point list is what makes it differ from choosing Polyline.
                Case "Direct"
                    alink.Line.Style = LineStyle.Polyline
                    alink.Points.Clear()
                Case "Bezier"
                    alink.Line.Style = LineStyle.Bezier
                Case "Polyline"
                    alink.Line.Style = LineStyle.Polyline
                Case "Spline"
                    alink.Line.Style = LineStyle.Spline
                Case "HV"
                    alink.Line.Style = LineStyle.HV
                Case "HVH"
                    alink.Line.Style = LineStyle.HVH
                Case "HVHV"
                    alink.Line.Style = LineStyle.HVHV
                Case "HVHVH"
                    alink.Line.Style = LineStyle.HVHVH
                Case "HVHVHV"
                    alink.Line.Style = LineStyle.HVHVHV
                Case "HVHVHVH"
                    alink.Line.Style = LineStyle.HVHVHVH
                Case "VH"
                    alink.Line.Style = LineStyle.VH
                Case "VHV"
                    alink.Line.Style = LineStyle.VHV
                Case "VHVH"
                    alink.Line.Style = LineStyle.VHVH
                Case "VHVHV"
                    alink.Line.Style = LineStyle.VHVHV
                Case "VHVHVH"
                    alink.Line.Style = LineStyle.VHVHVH
                Case "VHVHVHV"
                    alink.Line.Style = LineStyle.VHVHVHV

            End Select
            ' Selecting the link again after the change applies to every branch, including
            ' captions that matched none.
            m_ObteNix.Selection.SetSelection(alink)
        End If
        item = Nothing
    End Sub

    ' Test Selection
    Private Function CheckPopupMenuItem(ByVal in_MenuItem As KNGMenuItem, ByVal in_Selection As KNGSelection) As Boolean
        'Disable operations while on indeterminated status. 2006-12-6
        If in_Selection.OutOfDate Then
            ' A selection that is not up to date hides every selection item.
            Return False
        End If
        ' Most cases pass the selection's own capability flag through unchanged. Keys not listed,
        ' including linkSelectedBlock, hide the item.
        Select Case in_MenuItem.Key



            Case EnumMenu.HideBlocks
                ' HideBlocks needs a selection made only of nodes, with more than a single node
                ' and no view-only nodes. A one-node selection fails the second test.
                Return in_Selection.IsAllNodes And Not in_Selection.IsOnlySingleNodeSelected _
                 And Not in_Selection.ContainsViewOnlyNodes

            Case EnumMenu.DuplicateToComponent
                Return in_Selection.CanDuplicateToComponent
            Case EnumMenu.DecomposeToComponent
                Return in_Selection.CanDecomposeToComponent
            Case EnumMenu.AssignToComponent
                Return in_Selection.CanAssignToComponent
            Case EnumMenu.AssignToGroup
                Return in_Selection.CanAssignToGroup
            Case EnumMenu.NewGroup
                Return in_Selection.CanCreateNewGroup
            Case EnumMenu.showSelectionInNewWindow
                ' In a browser map both search items are hidden; elsewhere they follow
                ' CanSearchForLinkedDocuments.
                If m_ObteNix.DesignMap.IsBrowserMap Then
                    Return False
                End If
                Return in_Selection.CanSearchForLinkedDocuments
            Case EnumMenu.showSelectionInSerachResults
                If m_ObteNix.DesignMap.IsBrowserMap Then
                    Return False
                End If
                Return in_Selection.CanSearchForLinkedDocuments
            Case Else
                Return False

        End Select
    End Function
    ''' <summary>
    ''' Selection actions work on the owner's current selection, so they take no arguments apart
    ''' from the search-target flag.
    ''' </summary>
    Private Sub MenuItemsSelection_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, KNGMenuItem)
        Select Case item.Key
            Case EnumMenu.linkSelectedBlock
                m_ObteNix.LinkBlocks()
            Case EnumMenu.delete
                m_ObteNix.Selection.Remove()
            Case EnumMenu.paste
                m_ObteNix.Paste()
            Case CInt(EnumMenu.HideBlocks)
                m_ObteNix.EnforceHiddenSelectedBlocks()
            Case EnumMenu.DuplicateToComponent
                m_ObteNix.DuplicateToComponent()
            Case EnumMenu.DecomposeToComponent
                m_ObteNix.DecomposeToComponent()
            Case EnumMenu.AssignToComponent
                m_ObteNix.AssignToComponent()
            Case EnumMenu.AssignToGroup
                m_ObteNix.AssignToGroup()
            Case EnumMenu.NewGroup
                m_ObteNix.CreateNewGroup()
            Case EnumMenu.showSelectionInNewWindow
                ' Both search items call the same method; the Boolean alone picks the new-window
                ' form (True) over the search-results form (False).
                m_ObteNix.ShowLinkedDocumentsInSearchResults(True)

            Case EnumMenu.showSelectionInSerachResults
                m_ObteNix.ShowLinkedDocumentsInSearchResults(False)
        End Select
    End Sub

    ' Group


    Private Function CheckPopupMenuItem(ByVal in_MenuItem As KNGMenuItem, ByVal in_Group As KNGGroup) As Boolean

        'FLN_TestMode NodeSet status
        If Not in_Group.UptoDate And Not (in_MenuItem.Key = EnumMenu.AssociatedDesignMap) Then
            ' Like the node rule, an out-of-date group shows only the AssociatedDesignMap item.
            Return False
        End If
        ' Cases without a Return fall to the final Return True. ShowProperty is therefore shown
        ' for every group except KNGCommonPractices, release for a non-view-only KNGGroup that is
        ' not a KNGComponent, and setRoot for any group except the automatic root.
        Select Case in_MenuItem.Key
            Case CInt(EnumMenu.ShowProperty)
                ' FLN_User_TestMode disable properties on comment blocks
                If TypeOf in_Group Is KNGCommonPractices Then
                    Return False
                End If
            Case CInt(EnumMenu.HideBlocks)
                If in_Group.OnlyForView Then
                    Return False
                Else
                    Return True
                End If
            ' The tests run in order. A view-only group or a KNGComponent is rejected first, then
            ' anything that is not a KNGGroup, then a ViewOnlyGroup while ManualEdit is on.
            Case EnumMenu.release
                If in_Group.OnlyForView Then
                    Return False
                ElseIf TypeOf in_Group Is KNGComponent Then
                    Return False
                ElseIf Not TypeOf in_Group Is KNGGroup Then
                    Return False
                ElseIf m_ObteNix.ManualEdit And TypeOf in_Group Is ViewOnlyGroup Then
                    Return False
                End If
            Case EnumMenu.setRoot
                If in_Group.ID = m_ObteNix.DesignMap.AutomaticRoot Then Return False

            ' A ViewOnlyGroup qualifies only with a non-empty OwnerKDMId; any other group
            ' qualifies only as a KNGComponent. The submenu builder then gives the final answer.
            Case EnumMenu.AssociatedDesignMap
                'fln0039-1 This part is about associated designmap to calculate different to check based on in_group type
                If (TypeOf in_Group Is ViewOnlyGroup) Then
                    If CType(in_Group, ViewOnlyGroup).OwnerKDMId Is Nothing Then Return False
                ElseIf Not (TypeOf in_Group Is KNGComponent) Then
                    Return False
                End If
                'if it has never been owned, we still need to invite it..
                Return Me.CreateAssociatedDesignMapMenu(in_MenuItem, in_Group)
            Case EnumMenu.addNodeToComponent

                If in_Group.OnlyForView Then Return False

                ' Adding a child needs a group that allows children and is not a
                ' KNGCommonPractices. Only then is the node-type submenu rebuilt and the item
                ' shown.
                If Not in_Group.CanAddChild Then
                    Return False
                ElseIf TypeOf in_Group Is KNGCommonPractices Then
                    Return False
                Else
                    Me.CreateAddNodeToComponentTypeList(in_MenuItem)
                    Return True
                End If

            Case EnumMenu.expand
                Return in_Group.CanExpand
            Case EnumMenu.collapse
                Return in_Group.CanCollapse
            Case EnumMenu.ungroup
                'Disable ungroup in test mode.
                If in_Group.OnlyForView Then
                    Return False
                End If
                Return in_Group.CanUnGroup
            Case EnumMenu.showSelectionInNewWindow
                If TypeOf in_Group Is KNGComponent Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
        Return True

    End Function
    ''' <summary>
    ''' Nothing happens unless the current selection is still a KNGGroup. Each handled key calls the
    ''' matching ObteNix operation on that group.
    ''' </summary>
    Private Sub MenuItemsGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, KNGMenuItem)
        If TypeOf m_ObteNix.Selection.CurrentObject Is KNGGroup Then
            Dim Group As KNGGroup = CType(m_ObteNix.Selection.CurrentObject, KNGGroup)
            Select Case item.Key
                ' These keys have an empty branch, so clicking them here does nothing.
                Case EnumMenu.showSelectionInNewWindow, EnumMenu.releaseCP, EnumMenu.group

                Case EnumMenu.release
                    m_ObteNix.ReleaseGroup(Group)
                Case EnumMenu.openAssociatedDesignMap
                    m_ObteNix.OpenAssociatedDM(Group)
                Case EnumMenu.HideBlocks
                    m_ObteNix.EnforceHiddenSelectedBlocks()
                Case EnumMenu.setRoot
                    m_ObteNix.SetRoot(Group)

                Case EnumMenu.expand
                    m_ObteNix.Expand(Group)
                Case EnumMenu.collapse
                    m_ObteNix.Collapse(Group)

                Case EnumMenu.ungroup
                    m_ObteNix.UnGrouped(Group)
            End Select
        End If

    End Sub
    ' Blank Area
    Private Sub CreateAddNodeToComponentTypeList(ByVal in_ParentsItem As KNGMenuItem)

        ' Lists the primitive node types that are not viewer-only; a click places a block of that
        ' type into the component.
        in_ParentsItem.Items.Clear()
        Dim nType As KNNodeType
        For Each nType In PublicShare.g_nodeTypes
            If Not nType Is Nothing AndAlso (nType.IsPrimitive And Not nType.IsForViewerOnly) Then
                Dim item As KNGMenuItem = AppendPopupMenuItem(nType.DisplayName, in_ParentsItem, AddressOf Me.MenuItemsBlank_AddToComponent_Click)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The block is placed at PointF(0, 0) with the flag True, whereas the blank-area handler
    ''' passes False.
    ''' </summary>
    Private Sub MenuItemsBlank_AddToComponent_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        m_ObteNix.PlaceBlock(item.Text, True, New PointF(0, 0))
        item = Nothing

    End Sub

    ''' <summary>
    ''' Blank-area rules. The addnode item is always shown after its submenu is rebuilt. The group
    ''' item depends on whether any ungrouped group exists, and statistics is always shown. Keys not
    ''' listed hide the item.
    ''' </summary>
    Private Function CheckPopupMenuItem(ByVal in_MenuItem As KNGMenuItem) As Boolean
        Select Case in_MenuItem.Key
            Case EnumMenu.addnode
                'just check if there's any node type avalible to do it.
                Me.CreateAddNodeTypeList(in_MenuItem)
                Return True
            Case EnumMenu.group
                Return CreateGroupSubMenu(in_MenuItem)
            Case EnumMenu.startTestMode
                ' startTestMode needs the graph mode to equal 0 and the owner to allow testing;
                ' both must hold.
                Return (m_ObteNix.GraphMode = 0) AndAlso m_ObteNix.AllowTest
            Case EnumMenu.statistics
                Return True
            Case EnumMenu.returnToDesignView
                Return EnumGraphMode.TestMode = m_ObteNix.GraphMode
            Case EnumMenu.collapseAll
                Return m_ObteNix.CanCollapseAll
            Case EnumMenu.ExpandAll
                Return m_ObteNix.CanExpandAll

            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' Blank-area actions take no object because they act on the whole graph. Keys without a branch
    ''' do nothing.
    ''' </summary>
    Private Sub MenuItemsBlank_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As KNGMenuItem = CType(sender, KNGMenuItem)
        Select Case item.Key
            Case EnumMenu.startTestMode
                m_ObteNix.StartTestView()
            Case EnumMenu.statistics
                m_ObteNix.ShowStatistics()
            Case EnumMenu.returnToDesignView
                m_ObteNix.EndTestView()
            Case EnumMenu.collapseAll
                m_ObteNix.CollapseAll(False)
            Case EnumMenu.ExpandAll
                m_ObteNix.ExpandAll()
            Case EnumMenu.RejectTestResult
        End Select
    End Sub

    ''' <summary>
    ''' Builds the add-node submenu in two blocks: primitive types first, then a separator and the
    ''' composite types. Viewer-only and common-practice types are skipped. Trace for types P1, C1,
    ''' P2 gives P1, P2, separator, C1.
    ''' </summary>
    Private Sub CreateAddNodeTypeList(ByVal in_ParentsItem As KNGMenuItem)

        Dim nType As KNNodeType
        ' Entries are enabled only in DesignMode, read from the current mode each time the submenu
        ' is built.
        Dim ReadOnlyGraph As Boolean = (m_ObteNix.GraphMode = EnumGraphMode.DesignMode)
        Dim compositeNodeTypeList As New ArrayList
        in_ParentsItem.Items.Clear()
        For Each nType In PublicShare.g_nodeTypes
            If Not nType Is Nothing AndAlso Not nType.IsForViewerOnly AndAlso Not nType.IsCommonPractice Then
                If nType.IsPrimitive Then
                    AppendPopupMenuItem(nType.DisplayName, in_ParentsItem, AddressOf Me.MenuItemsBlank_Add_Click, ReadOnlyGraph)
                Else
                    compositeNodeTypeList.Add(nType)
                End If
            End If
        Next

        ' The separator appears only when at least one composite type exists, so a list of
        ' primitives alone has no trailing separator.
        If compositeNodeTypeList.Count <> 0 Then
            in_ParentsItem.Items.Add(New ToolStripSeparator)
            For Each nType In compositeNodeTypeList
                AppendPopupMenuItem(nType.DisplayName, in_ParentsItem, AddressOf Me.MenuItemsBlank_Add_Click, ReadOnlyGraph)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The caption is the chosen type's display name; the block goes to PointF(0, 0) with the flag
    ''' False.
    ''' </summary>
    Private Sub MenuItemsBlank_Add_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        m_ObteNix.PlaceBlock(item.Text, False, New PointF(0, 0))
        item = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the group submenu and m_UngroupedList together, so entry i of the submenu and item
    ''' i of the list refer to the same group. Only KNGGroup nodes not already grouped are listed.
    ''' Returns True when at least one entry exists.
    ''' </summary>
    Private Function CreateGroupSubMenu(ByVal in_ParentsItem As KNGMenuItem) As Boolean
        in_ParentsItem.Items.Clear()
        ' The list is reset along with the submenu so that indexes from an earlier popup cannot
        ' map to stale groups.
        m_UngroupedList.Clear()
        Dim n As Node
        For Each n In m_ObteNix.AddFlow1.Nodes
            If TypeOf n Is KNGGroup Then
                Dim obj As KNGGroup = CType(n, KNGGroup)
                If Not obj.IsGrouped Then
                    Me.m_UngroupedList.Add(obj)
                    AppendPopupMenuItem(obj.Text, in_ParentsItem, AddressOf Me.MenuItemsBlank_Group_Click)
                End If
            End If
        Next
        ' At this point the count holds only group entries, so the separator and "group all" entry
        ' appear only with two or more ungrouped groups. Example: G1 and G2 give G1, G2,
        ' separator, group all.
        If in_ParentsItem.Items.Count > 1 Then
            AppendPopupMenuItem("-", in_ParentsItem, AddressOf Me.MenuItemsBlank_Group_Click)
            AppendPopupMenuItem(PublicShare.GetLocalizedString("strGroupAll"), in_ParentsItem, AddressOf Me.MenuItemsBlank_Group_Click)
        End If
        ' With no ungrouped groups the submenu is empty and the item is hidden.
        If in_ParentsItem.Items.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The clicked entry's position in its owner's Items is the index into m_UngroupedList. In the
    ''' example above, clicking G2 gives index 1 and groups list item 1, which is G2.
    ''' </summary>
    Private Sub MenuItemsBlank_Group_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' The separator and the "group all" entry sit at indexes at or beyond the list's Count.
        ' The index check therefore ignores the separator, and "group all" is caught earlier by
        ' its localized text.
        Dim itemIndex As Integer = item.Owner.Items.IndexOf(item)
        If item.Text = PublicShare.GetLocalizedString("strGroupAll") Then
            Me.m_ObteNix.GroupAll()
        ElseIf itemIndex < Me.m_UngroupedList.Count Then
            m_ObteNix.Grouped(CType(Me.m_UngroupedList.Item(itemIndex), KNGGroup))

        End If
    End Sub
End Class
