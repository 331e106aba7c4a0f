' Declares the designer-managed half of a Windows Forms user control: its list view, tree views,
' panels, tab and button items and text box, the disposal hook, and the private state fields,
' relation path constants and events that the rest of the class works with. The relation constants
' join a direction prefix and an object kind with a backslash. Dispose releases the component
' container before disposing the base control.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.Editors
Imports DevComponents.Editors.ComboItem
Imports System.Collections.Generic
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class BlockFilterMk2
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block ensures the base control is disposed even if releasing the component
        ' container throws. The container is touched only on an explicit dispose, and only when it
        ' was created.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents BlockFilter_Associated_ListView As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents BlockFilter_AssociatedTabItem As DevComponents.DotNetBar.TabItem
    Friend WithEvents BlockFilter_ControlContainer As DevComponents.DotNetBar.ControlContainerItem
    Friend WithEvents BlockFilter_Blocks_Panel As System.Windows.Forms.Panel
    Friend WithEvents BlockFilter_Circular_Panel As System.Windows.Forms.Panel
    Friend WithEvents NameFilter_HideAllButton As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents NameFilter_ShowAllButton As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents AppFilter_HideAllButton As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents AppFilter_ShowAllButton As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents NameFilter_ControlContainer As DevComponents.DotNetBar.ControlContainerItem
    Friend WithEvents NameFilter_TextBox As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents Relations_TreeView As DranoTo.WorkaroundTreeView
    Friend WithEvents BlockFilter_Blocks_TreeView As DranoTo.WorkaroundTreeView
    Friend WithEvents BlockFilter_Circle_TreeView As DranoTo.WorkaroundTreeView

#Region "Class members"

    ''' <summary>
    ''' This is the Win32 key state query. The high bit of the returned Short is set while the given
    ''' virtual key is held down.
    ''' </summary>
    Private Declare Function GetKeyState Lib "user32" (ByVal vKey As Integer) As Short

    Private m_kdmFilerInfoKDMs As System.Collections.ArrayList
    Private m_kdmFilterDocId As String
    Private m_kdmFilterProjId As String
    Private m_project As KNProject
    Private Const DEF_LOADED_CIRCULAR_COUNT As Integer = 1000

    'Related objects strings
    Private Const _REFTO As String = "REFTO"
    Private Const _REFBY As String = "REFBY"
    Private Const _MODEL As String = "Model"
    Private Const _C3DPROJECT As String = "C3dProject"
    Private Const _MASTER As String = "Master"
    Private Const _LINKSET As String = "LinkSet"
    Private Const _SET As String = "Set"
    Private Const _KDM As String = "DesignMap"

    ''' <summary>
    ''' Each public path is a direction, a backslash, then a kind. For example, REFTO_MASTER is
    ''' "REFTO\Master" and REFBY_KDM is "REFBY\DesignMap". The eight values cover both directions
    ''' for the Master, LinkSet, Set and DesignMap kinds, while the Model and C3dProject strings are
    ''' not combined here.
    ''' </summary>
    Public Const REFTO_MASTER As String = _REFTO & "\" & _MASTER
    Public Const REFTO_LINKSET As String = _REFTO & "\" & _LINKSET
    Public Const REFTO_SET As String = _REFTO & "\" & _SET
    Public Const REFTO_KDM As String = _REFTO & "\" & _KDM
    Public Const REFBY_MASTER As String = _REFBY & "\" & _MASTER
    Public Const REFBY_LINKSET As String = _REFBY & "\" & _LINKSET
    Public Const REFBY_SET As String = _REFBY & "\" & _SET
    Public Const REFBY_KDM As String = _REFBY & "\" & _KDM

    Private m_currentBlock As TreeNode
    Private m_Designmap As KNDesignMap
    Private m_lastAppliedRelation As SortedList
    Private m_allIDsList As ArrayList
    Private m_circleReload_automaticRoot As String
    Private m_circleReload_relations As SortedList

#End Region


#Region "Events"
    ''' <summary>
    ''' These events are declared Private, so they can only be raised and handled from inside this
    ''' class. Code hosting the control cannot subscribe to them.
    ''' </summary>
    Private Event HideBlocks As HideBlocksEventHandler
    Private Event ShowBlocks As ShowBlocksEventHandler
    Private Event SelectBlocks As SelectBlocksEventHandler
    Private Event RelationFilterChanged As RelationFilterChangedEventHandler

#End Region

End Class
