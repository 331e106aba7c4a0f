' Defines part of a Windows Forms user control that shows a graph built on Lassalle.Flow and the
' DranoTo library. It hands out three lazily built fonts that all instances share, and its
' constructor runs the designer setup and two initializers before it loads a custom pan cursor,
' with a fallback if that load fails. Dispose releases the cursor, any test documents, the graph's
' nodes and the designer components, in that order. The rest declares the state that the other
' parts of the class share: the design map, view, selection, document and project references,
' zoom, pan and drag tracking, bird-view placement and link styling, plus the events the control
' raises.
Imports DranoTo
Imports Lassalle.Flow
Imports System.Drawing.Drawing2D
Imports DranoTo.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Xml.XPath
Imports DranoTo.Docking
Imports DMResourceManager

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' These shared fonts start as Nothing and are built on first request by the matching Get
    ''' function, so every instance shares one Font object per kind.
    ''' </summary>
    Private Shared _defaultNodeFont As System.Drawing.Font = Nothing
    ' Default link font
    Private Shared _defaultLinkFont As System.Drawing.Font = Nothing
    Private Shared _defaultGroupFont As System.Drawing.Font = Nothing
    ''' <summary>
    ''' KN standard node  font
    ''' </summary>
    Public Shared Function GetDefaultNodeFont() As Font

        ' Create the default font if it's not already done
        If (_defaultNodeFont Is Nothing) Then

            ' The font is created once and shared by every ObteNix instance. Callers must not
            ' dispose the returned font, or every later caller would get a disposed object.
            ' GraphicsUnit.Pixel makes 12 a pixel height, not a point size.
            _defaultNodeFont = New Font(FontFamily.GenericSansSerif, 12.0F, FontStyle.Regular, GraphicsUnit.Pixel)

        End If

        Return _defaultNodeFont

    End Function
    ''' <summary>
    ''' KN standard link font
    ''' </summary>
    Public Shared Function GetDefaultLinkFont() As Font

        ' Create the default font if it's not already done
        If (_defaultLinkFont Is Nothing) Then

            ' Link text uses a 10-pixel font, a little smaller than the 12-pixel node and group
            ' fonts.
            _defaultLinkFont = New Font(FontFamily.GenericSansSerif, 10.0F, FontStyle.Regular, GraphicsUnit.Pixel)

        End If

        Return _defaultLinkFont

    End Function
    ''' <summary>
    ''' KN standard group font
    ''' </summary>
    Public Shared Function GetDefaultGroupFont() As Font

        ' Create the default font if it's not already done
        If (_defaultGroupFont Is Nothing) Then
            ' The group font has the same size as the node font but is its own object, so
            ' disposing or changing one does not touch the other.
            _defaultGroupFont = New Font(FontFamily.GenericSansSerif, 12.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        End If
        Return _defaultGroupFont
    End Function

    ''' <summary>
    ''' The designer call comes first, then the two initializers run in this fixed order, and only
    ''' then is the pan cursor loaded.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        InitializeObteNixSystem()
        InitializeDranoToSystem()

        ' Cursor(Type, String) reads "closedHand.cur" as an embedded resource found through this
        ' control's type, and it throws if the resource is missing or cannot be read.
        Try
            m_s_panCursor = New Cursor(Me.[GetType](), "closedHand.cur")
        Catch
            ' When the load throws, the field is still Nothing, so the stock hand cursor takes its
            ' place and the field never stays empty after construction.
            If m_s_panCursor Is Nothing Then
                m_s_panCursor = Cursors.Hand
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Gives callers a public way to run the full managed disposal path below.
    ''' </summary>
    Public Sub DisposeGraph()
        Dispose(True)
    End Sub

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Overloads Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Cursors.Hand is a shared stock cursor, so only a cursor loaded from the resource is
            ' disposed here.
            If Not m_s_panCursor Is Nothing AndAlso Not m_s_panCursor Is Cursors.Hand Then
                m_s_panCursor.Dispose()
            End If
            ' Test documents exist only when test mode was turned on, so they are destroyed only
            ' in that case.
            If m_TestMode = True Then
                DestroyTestDocuments()
            End If
            ' Each item in AddFlow1.Nodes is cast to KNGNode by the loop, so an item of any other
            ' type would throw InvalidCastException.
            Dim node As KNGNode
            If Not components Is Nothing Then
                ' Nodes are disposed only when the designer components container exists.
                ' KNGComponent and KNGGroup are cast so that their own Dispose runs, KNGOpNode
                ' nodes are passed over, and every other node gets the base Dispose.
                For Each node In Me.AddFlow1.Nodes
                    If TypeOf node Is KNGComponent Then
                        DirectCast(node, KNGComponent).Dispose()
                    ElseIf TypeOf node Is KNGOpNode Then

                    ElseIf TypeOf node Is KNGGroup Then
                        DirectCast(node, KNGGroup).Dispose()
                    Else
                        node.Dispose()
                    End If
                Next

                ' The designer components are released after the nodes.
                components.Dispose()
            End If


        End If
        ' The base UserControl disposal runs on both the disposing and the finalizer paths.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer

#Region "Variables Declarations "

    Private Const MaxPictureSize As Int64 = 95000000

    Private WithEvents m_designMap As DranoTo.KNDesignMap
    Private WithEvents m_NodeCache As DranoTo.KNNodeCache
    Private WithEvents m_Selection As KNGSelection

    Private m_DesignView As DranoTo.KNDesignMapView
    Friend m_Document As DranoTo.KNDocument
    Friend m_Project As DranoTo.KNProject
    Friend m_IsReadOnly As Boolean
    Friend m_MenuItems As KNGMenuItems
    ''' <summary>
    ''' A new control starts in view-only mode.
    ''' </summary>
    Private m_GraphMode As EnumGraphMode = EnumGraphMode.ViewOnlyMode
    Private m_AppLinker As DranoTo.ApplicationLinker
    Private m_DefBackColor As Drawing.Color
    Private m_SelectMode As EnumSelectMode

    Friend m_Root As KNGNode

    Private m_DesignMapChanged As Boolean = False
    ''' <summary>
    ''' Every instance builds its own link type picker at field initialization and passes itself to
    ''' it.
    ''' </summary>
    Friend m_frmLinkTypePicker As frmLinkTypePicker = New frmLinkTypePicker(Me)
    Friend m_KNGItems As KNGItems
    Private m_Orientation As DranoTo.KNDesignMapView.enumOrientation = DranoTo.KNDesignMapView.enumOrientation.Up
    Private m_Status As DranoTo.KNStatus
    Private m_Filter As DranoTo.KNDesignMapFilter
    Private m_TestMode As Boolean = False
    Private m_Settings As KNSettings
    Private m_LayOut As KNGLayOut

    Private m_frmStatus As frmStatus

    Private m_LastSnapShot As DranoTo.KNDesignMap

    Private m_lastSnapTime As DateTime

    Private m_ManualEdit As Boolean = False

    Private m_MouseLocation As PointF
    'DesignView used in thread
    Private m_view As KNDesignMapView

    Private ltm As Long

    Private m_ProgageStarted As Boolean = False

    Private hideControls As Boolean

    Private m_CurrentNodeRtf As System.Windows.Forms.RichTextBox
    Private m_IsFreeStyle As Boolean = False
    Private m_freeStyleMoveOnly As Boolean = False

    Private m_closure As DranoTo.KNCustomziedFilter
    Private m_ViewRatedZoom As Boolean = False
    Private m_GroupLayOut As Boolean = False

    'preview state variables
    Private m_frmTableList As frmGroupLinks
    ''' <summary>
    ''' A non-generic list, so items come back as Object and must be cast.
    ''' </summary>
    Private m_EnforceInVisibleBlocks As New System.Collections.ArrayList
    Private m_IsSetting As Boolean = False
    Private m_ListIsShowing As Boolean = False
    Private m_working As Boolean = False
    Private m_isSettingGroupsTree As Boolean = False

    Private m_CompactMode As Boolean = False
    Private m_showToolTipEnabled As Boolean = True
    Private m_LastSplitPosition As Integer
    Private m_AllowTest As Boolean = True

    'Multi-link
    Private m_MultiLinkText As String = Nothing

    Private m_AllowGroup As Boolean = True
    Private m_CanShowTooltip As Boolean = True
    Private holdListView As Boolean = False
    Private m_ShowLinkText As Boolean = True
    ''' <summary>
    ''' A non-generic Stack, so popped items come back as Object.
    ''' </summary>
    Private m_cursors As New Stack()
    Private m_autoHighlighSelection As Boolean = True

    Private ReadOnly m_s_panCursor As Cursor = Nothing
    ''' <summary>
    ''' Default zoom step of 1.25 and an upper zoom bound of 5.0.
    ''' </summary>
    Private m_s_zoomRatio As Single = 1.25F
    Private m_s_maximumZoomRatio As Single = 5.0F

    'for dragging KDMs on the Shell
    Private m_ptFirstDown As Point
    ''' <summary>
    ''' Mouse-down and current mouse points kept while panning, zooming or dragging. The three flags
    ''' below record which of those gestures is in progress.
    ''' </summary>
    Private m_ptMouseDown As Point
    Private m_ptMouseNow As Point
    Private m_onPan As Boolean = False
    Private m_onZoom As Boolean = False
    Private m_onZoomWindow As Boolean = False

    Private m_mouseMoved As Boolean = False
    Private m_ControlOn As Boolean = False

    Private m_dragKDM As Boolean = False
    Private m_dragCNT As Integer = 0
    ''' <summary>
    ''' The bird view starts docked at the lower right. The X and Y fields below hold its docked
    ''' coordinates.
    ''' </summary>
    Private m_birdViewDock As BirdViewDockLocations = BirdViewDockLocations.LowerRight
    Private m_birdViewDockX, m_birdViewDockY As Integer
    'var to store link color
    Private pLinkColor As Color = Drawing.Color.Gray
    Private pLinkWidth As Integer = 1
    Private pLinkTextColor As Color = Drawing.Color.Gray
    ''' <summary>
    ''' A public counter that starts at zero.
    ''' </summary>
    Public EditTimeCounter As Integer = 0
#End Region

#Region "Event declarations"

    Public Event Open As OpenEventHandler
    Public Event OpenTestView As OpenTestViewEventHandler
    Public Event AfterEndTestView As AfterEndTestViewEventHandler
    Public Event SelectionChange As SelectionChangeEventHandler
    Public Event DesignMapUpdate As DesignMapUpdateEventHandler
    Public Event Modechange As ModechangeEventHandler
    Public Event SelectModeChange As SelectModeChangeEventHandler
    Public Event ShowPropertyPage As ShowPropertyPageEventHandler
    Public Event ClickNode As ClickNodeEventHandler
    Public Event DblClick As DblClickEventHandler
    Public Event ListLinkSelected As ListLinkSelectedEventHandler
    Public Event HiddenBlocksChange As HiddenBlocksChangeEventHandler
    Public Event GroupStatusChange As GroupStatusChangeEventHandler
    Public Event BirdViewToggled As BirdViewToggledEventHandler
    Public Event ObteNixMouseMove As ObteNixMouseMoveEventHandler
    Public Event ObteNixMouseUp As ObteNixMouseUpEventHandler
    Public Event ObteNixMouseDown As ObteNixMouseDownEventHandler
    Public Event ObteNixMouseWheel As ObteNixMouseWheelEventHandler
    Public Event AfterNodesMove As AfterNodesMoveEventHandler
    Public Event DragDrop As DragDropEventHandler
    Public Event DrawNode As DrawNodeEventHandler
    Public Event BeforeContextMenuShown As BeforeContextMenuShownEventHandler
    Public Event AfterZoomView As AfterZoomViewEventHandler
    Public Event OnBeforePaste As OnBeforePasteEventHandler

    Public Event OnBeforeShowDocsInSearchResults As OnBeforeShowDocsInSearchResultsEventHandler
    Public Event OnAfterShowDocsInSearchResults As OnAfterShowDocsInSearchResultsEventHandler

    Private m_statusMessage As String = ""
#End Region

#Region "Menu Processing Variables"
    Public UseLinkerMenuForBlocks As Boolean = True
    Dim tb As Boolean = False
    Dim m_StartMoveBirdView As Boolean = False
    Dim m_ShowBirdView As Boolean = False
    ''' <summary>
    ''' Starts at (-1, -1), a point outside any real client position.
    ''' </summary>
    Private m_bvLocation As Drawing.Point = New Point(-1, -1)
    Private m_birdViewFrame As Lassalle.Flow.Node
    Private m_birdViewMoveSpot As Point
    ''' <summary>
    ''' The bird view is 200 units in size, never smaller than 50, and sits 20 pixels in from each
    ''' edge.
    ''' </summary>
    Private Const BIRD_VIEW_SIZE As Single = 200
    Private Const BIRD_VIEW_MIN_SIZE As Single = 50
    Private Const BIRD_VIEW_MARGIN_X As Int32 = 20
    Private Const BIRD_VIEW_MARGIN_Y As Int32 = 20
    Private m_birdViewWindowIsMoving As Boolean = False

    Private m_isWindowDragged As Boolean = False
    Private m_difX As Integer
    Private m_difY As Integer
    Private m_lastPosition As Point
    ''' <summary>
    ''' Set once at five pixels and read-only after that.
    ''' </summary>
    Private ReadOnly m_dragThreshold As Int32 = 5

#End Region

End Class
