' Declares a Windows Forms user control that keeps page state: flags for dirty, read-only,
' out-of-date, updating and test modes, lists of revisions and link logs, a hashtable of ranges,
' and the selected cell of two parameter grids. Construction runs three steps in a fixed order:
' the designer setup, then the creation of a rich-text control at a fixed position, then the
' addition of groups. The control declares before-update, after-update and impact-analysis-change
' events for listeners to handle.
Imports System
Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports DevComponents.DotNetBar
Imports ESSCOUNITLib
Imports DralaTo

Partial Public Class KNNodePropertyPage
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents groupCustParams As DevComponents.DotNetBar.ExplorerBarGroupItem
    Friend WithEvents chkAutoUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents m_btnOpenDoc As DevComponents.DotNetBar.ButtonX
    Friend WithEvents m_blockTypeValueLabel As System.Windows.Forms.Label
    Friend WithEvents m_blockTypeLabel As System.Windows.Forms.Label
#End Region

    ' Attributes or properties
    Private m_designMapNode As KNDesignMapNode
    Private m_clonedNode As KNNode
    Private m_revisions As ArrayList
    Private m_dirty As Boolean
    Private m_sections As KNConditionSections
    Private m_linkLogs As ArrayList
    Private m_readOnly As Boolean = False
    Private m_outOfDate As Boolean
    Private m_dmxReadOnly As Boolean = True
    Private m_updating As Boolean
    Private m_testMode As Boolean
    Private indexToRemove As Integer  'indicates the row index to be removed from grdParameter/grdCustParameters
    Private customParamSelected As Boolean = False    'depending on which DataGrid is selected (grdParam or grdCustParam), the value is True or False
    Public Event BeforeUpdate As BeforeUpdateEventHandler
    Public Event AfterUpdate As AfterUpdateEventHandler
    Public Event OnNodeImpactAnalysisChange As OnNodeImpactAnalysisChangeEventHandler

    Friend WithEvents tabLinkHistory As DevComponents.DotNetBar.TabItem
    Friend WithEvents tabCurrent As DevComponents.DotNetBar.TabItem
    Friend WithEvents tabProperties As DevComponents.DotNetBar.TabControl
    Friend WithEvents TabControlPanel1 As DevComponents.DotNetBar.TabControlPanel

    ''' <summary>
    ''' The field initializer runs before the constructor body, so the hashtable already exists,
    ''' though empty, when InitializeComponent, Initialize and AddGroups run.
    ''' </summary>
    Private m_ranges As New Hashtable()
    Private custParameterSelectedCell As Point
    Private parameterSelectedCell As Point

    ''' <summary>
    ''' Initialize runs after InitializeComponent, so the new instance it assigns to
    ''' KnRichTextControl1 replaces anything the designer setup put in that field.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        Initialize()
        AddGroups()
    End Sub

    Private Sub Initialize()
        ' The bounds are in pixels: location (16, 128) and size 256 by 24 put the control's edges
        ' at x 16 to 272 and y 128 to 152.
        KnRichTextControl1 = New KNRichTextControl()
        KnRichTextControl1.Location = New System.Drawing.Point(16, 128)
        KnRichTextControl1.Name = "KnRichTextControl1"
        KnRichTextControl1.SelectionFont = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        KnRichTextControl1.Size = New System.Drawing.Size(256, 24)
        KnRichTextControl1.TabIndex = 1
    End Sub

    ''' <summary>
    ''' Managed components are released only when disposing is True, but the base class cleanup runs
    ''' in both cases.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents grdParameter As WorkaroundDataGrid
End Class
