' Gives each menu command a fixed integer code, with the codes grouped into bands of thousands:
' node 10xxx, link 11xxx, expand 12xxx, component 13xxx, test 14xxx, common and view 17xxx, and
' the separator at 18000. The smaller enums name the selection modes, the kinds of item a menu
' entry can target, and the modes of the graph.
Imports System.ComponentModel

Public Enum EnumMenu
    'Node menu
    ShowProperty = 10001
    impactAnalysis = 10100
    highlightCriticalPath = 10101
    highlightWhoIAffect = 10102
    highlightWhoAffectsMe = 10103
    showCriticalPath = 10104
    showWhoIAffect = 10105
    showWhoAffectsMe = 10106
    refresh = 10107
    whereUsed = 10108
    Customized = 10109
    HideBlocks = 10110

    changeStatus = 10200
    changeNodeType = 10300
    ''' <summary>
    ''' setRoot goes back to 10002, so the unnumbered members after it count up by one: openOwner is
    ''' 10003 and ReplaceTag ends at 10016, below impactAnalysis at 10100, so no value repeats.
    ''' </summary>
    setRoot = 10002
    openOwner
    openSource
    addNodeLink
    importParameter
    transferOwnerShip
    CreateDesignMap
    openAssociatedDesignMap
    importParameterFromText
    AddToContainer
    Sync
    SetAsGroupRoot
    EditTag
    DeleteTag
    ReplaceTag

    'Link menu
    switchLinkDirection = 11001
    changeLinkType = 11100

    changeLinkShape = 11102
    changeLinkAttributes = 11103
    DecomposeToComponent = 11201
    AssignToComponent = 11202
    ''' <summary>
    ''' AssignToGroup takes 11203 and NewGroup takes 11204, counting on from AssignToComponent.
    ''' </summary>
    AssignToGroup
    NewGroup

    AssociateWithComponent = 11212
    AssociatedDesignMap

    'Expand menu
    expand = 12001
    ''' <summary>
    ''' The unnumbered members count up from expand, so release is 12002 and ExpandAll is 12009.
    ''' </summary>
    release
    collapse
    group
    ungroup
    releaseCP
    GroupMyComponent
    collapseAll
    ExpandAll

    'Component menu
    addNodeLinkToComponent = 13001
    addNodeToComponent
    SplitNode
    DuplicateToComponent

    'testMode menu
    startTestMode = 14001
    acceptTestResult
    RejectTestResult
    statistics

    'common menu
    delete = 17001
    createCP
    copy
    cut
    paste
    pasteReference
    linkSelectedBlock
    addnode
    deleteFromComponent


    'view menu
    returnToDesignView = 17101
    showSelectionInSerachResults
    showSelectionInNewWindow


    seperater = 18000
    ' Members callers name that no first-commit member is, each with a value of its own
    ImpacAnalysis_All = 10111
End Enum
Public Enum EnumSelectMode
    None
    SelectNormal
    SelectZoomIn
    SelectZoomOut
    SelectZoomWindow
End Enum
Friend Enum EnumMenuItemObject
    Blank
    PrimitiveNode
    Group
    Link
    Selection
    Seperator
End Enum
Public Enum EnumGraphMode
    DesignMode
    NavigateMode
    TestMode
    ImpactAnalysisMode
    WaitForApplicationLinkerMode
    WaitForSetStatus
    ReadOnlyMode
    ViewOnlyMode
    OutlineMode

End Enum
