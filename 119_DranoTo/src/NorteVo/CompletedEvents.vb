Option Strict Off
Option Explicit On

' Generated-code part of the ZenteBex SOAP proxy that the first commit lacks: the completion
' delegates and completion arguments of the asynchronous calls, in the form of the proxy's other
' generated classes (Reference.vb, SVCServer.vb).

Namespace NorteVo

    ''' <summary>
    ''' Handler shape for the addUser completion. The e argument's Result returns the User only when
    ''' the call neither failed nor was cancelled, and throws otherwise. Each delegate below pairs
    ''' the completion args class of the same name with an Object sender.
    ''' </summary>
    Public Delegate Sub addUserCompletedEventHandler(ByVal sender As Object, ByVal e As addUserCompletedEventArgs)
    Public Delegate Sub addViewCompletedEventHandler(ByVal sender As Object, ByVal e As addViewCompletedEventArgs)
    ''' <summary>
    ''' Handler for bogusMethod completion. Its args class returns a NodeRevision from Result.
    ''' </summary>
    Public Delegate Sub bogusMethodCompletedEventHandler(ByVal sender As Object, ByVal e As bogusMethodCompletedEventArgs)
    ''' <summary>
    ''' Handler for checkInDocument completion. Result on its args returns a DocumentDataResponse.
    ''' </summary>
    Public Delegate Sub checkInDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As checkInDocumentCompletedEventArgs)
    Public Delegate Sub checkOutDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As checkOutDocumentCompletedEventArgs)
    Public Delegate Sub checkRuleCompletedEventHandler(ByVal sender As Object, ByVal e As checkRuleCompletedEventArgs)
    Public Delegate Sub checkRuleByIDCompletedEventHandler(ByVal sender As Object, ByVal e As checkRuleByIDCompletedEventArgs)
    Public Delegate Sub checkRulesByAssociationCompletedEventHandler(ByVal sender As Object, ByVal e As checkRulesByAssociationCompletedEventArgs)
    Public Delegate Sub commitComponentCompletedEventHandler(ByVal sender As Object, ByVal e As commitComponentCompletedEventArgs)
    Public Delegate Sub commitDesignMapCompletedEventHandler(ByVal sender As Object, ByVal e As commitDesignMapCompletedEventArgs)
    Public Delegate Sub commitNodeCompletedEventHandler(ByVal sender As Object, ByVal e As commitNodeCompletedEventArgs)
    Public Delegate Sub documentAttributeSearchCompletedEventHandler(ByVal sender As Object, ByVal e As documentAttributeSearchCompletedEventArgs)
    ''' <summary>
    ''' Unlike its neighbours, this handler takes the plain AsyncCompletedEventArgs. That class has
    ''' no Result property, so a handler can read only Error, Cancelled and UserState.
    ''' </summary>
    Public Delegate Sub doesNothingCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub downloadLiveServerDataCompletedEventHandler(ByVal sender As Object, ByVal e As downloadLiveServerDataCompletedEventArgs)
    ''' <summary>
    ''' Handler for dummy completion. Its args class returns a DownloadLiveServerDataRequest from
    ''' Result.
    ''' </summary>
    Public Delegate Sub dummyCompletedEventHandler(ByVal sender As Object, ByVal e As dummyCompletedEventArgs)
    Public Delegate Sub getAccessEntriesForProjectCompletedEventHandler(ByVal sender As Object, ByVal e As getAccessEntriesForProjectCompletedEventArgs)
    Public Delegate Sub getAccessEntriesForUserCompletedEventHandler(ByVal sender As Object, ByVal e As getAccessEntriesForUserCompletedEventArgs)
    Public Delegate Sub getAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As getAccessEntryCompletedEventArgs)
    Public Delegate Sub getActionDataCompletedEventHandler(ByVal sender As Object, ByVal e As getActionDataCompletedEventArgs)
    Public Delegate Sub getActionsForKeywordCompletedEventHandler(ByVal sender As Object, ByVal e As getActionsForKeywordCompletedEventArgs)
    Public Delegate Sub getActionsForLinkCompletedEventHandler(ByVal sender As Object, ByVal e As getActionsForLinkCompletedEventArgs)
    Public Delegate Sub getActiveNodesCompletedEventHandler(ByVal sender As Object, ByVal e As getActiveNodesCompletedEventArgs)
    Public Delegate Sub getAffectedCompletedEventHandler(ByVal sender As Object, ByVal e As getAffectedCompletedEventArgs)
    Public Delegate Sub getAffectingCompletedEventHandler(ByVal sender As Object, ByVal e As getAffectingCompletedEventArgs)
    Public Delegate Sub getAllRuleTypesCompletedEventHandler(ByVal sender As Object, ByVal e As getAllRuleTypesCompletedEventArgs)
    Public Delegate Sub getAllViewsCompletedEventHandler(ByVal sender As Object, ByVal e As getAllViewsCompletedEventArgs)
    Public Delegate Sub getCPMNodesCompletedEventHandler(ByVal sender As Object, ByVal e As getCPMNodesCompletedEventArgs)
    Public Delegate Sub getCTNSByDesignNodeIDCompletedEventHandler(ByVal sender As Object, ByVal e As getCTNSByDesignNodeIDCompletedEventArgs)
    Public Delegate Sub getClosureCompletedEventHandler(ByVal sender As Object, ByVal e As getClosureCompletedEventArgs)
    Public Delegate Sub getClosure2CompletedEventHandler(ByVal sender As Object, ByVal e As getClosure2CompletedEventArgs)
    Public Delegate Sub getComponentCompletedEventHandler(ByVal sender As Object, ByVal e As getComponentCompletedEventArgs)
    Public Delegate Sub getContainerTreeFoldersCompletedEventHandler(ByVal sender As Object, ByVal e As getContainerTreeFoldersCompletedEventArgs)
    Public Delegate Sub getContainerTreeNodeContentCompletedEventHandler(ByVal sender As Object, ByVal e As getContainerTreeNodeContentCompletedEventArgs)
    Public Delegate Sub getDesignMapCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapCompletedEventArgs)
    Public Delegate Sub getDesignMapAccessEntriesCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapAccessEntriesCompletedEventArgs)
    Public Delegate Sub getDesignMapAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapAccessEntryCompletedEventArgs)
    Public Delegate Sub getDesignMapByIDCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapByIDCompletedEventArgs)
    Public Delegate Sub getDesignMapLinksCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapLinksCompletedEventArgs)
    Public Delegate Sub getDesignMapNodeRevisionsCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapNodeRevisionsCompletedEventArgs)
    Public Delegate Sub getDesignMapsCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapsCompletedEventArgs)
    Public Delegate Sub getDesignMapsForNodeCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignMapsForNodeCompletedEventArgs)
    Public Delegate Sub getDesignViewsForNodeCompletedEventHandler(ByVal sender As Object, ByVal e As getDesignViewsForNodeCompletedEventArgs)
    Public Delegate Sub getDocsEditInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getDocsEditInfoCompletedEventArgs)
    Public Delegate Sub getDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As getDocumentCompletedEventArgs)
    Public Delegate Sub getKnowledgeStoreCompletedEventHandler(ByVal sender As Object, ByVal e As getKnowledgeStoreCompletedEventArgs)
    Public Delegate Sub getDocumentAttributeTypesCompletedEventHandler(ByVal sender As Object, ByVal e As getDocumentAttributeTypesCompletedEventArgs)
    Public Delegate Sub getDocumentDataCompletedEventHandler(ByVal sender As Object, ByVal e As getDocumentDataCompletedEventArgs)
    Public Delegate Sub getDocumentHistoryCompletedEventHandler(ByVal sender As Object, ByVal e As getDocumentHistoryCompletedEventArgs)
    Public Delegate Sub getDocumentsCompletedEventHandler(ByVal sender As Object, ByVal e As getDocumentsCompletedEventArgs)
    Public Delegate Sub getGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As getGroupsCompletedEventArgs)
    ''' <summary>
    ''' Handler for getHash completion. Result on its args returns the hashtable type as named.
    ''' </summary>
    Public Delegate Sub getHashCompletedEventHandler(ByVal sender As Object, ByVal e As getHashCompletedEventArgs)
    Public Delegate Sub getKnowledgeStoresCompletedEventHandler(ByVal sender As Object, ByVal e As getKnowledgeStoresCompletedEventArgs)
    Public Delegate Sub getLatestDesignMapCompletedEventHandler(ByVal sender As Object, ByVal e As getLatestDesignMapCompletedEventArgs)
    Public Delegate Sub getLatestNodesCompletedEventHandler(ByVal sender As Object, ByVal e As getLatestNodesCompletedEventArgs)
    Public Delegate Sub getLegacyObjectCompletedEventHandler(ByVal sender As Object, ByVal e As getLegacyObjectCompletedEventArgs)
    Public Delegate Sub getLegacyObjectByNameCompletedEventHandler(ByVal sender As Object, ByVal e As getLegacyObjectByNameCompletedEventArgs)
    Public Delegate Sub getLegacyObjectTypeCompletedEventHandler(ByVal sender As Object, ByVal e As getLegacyObjectTypeCompletedEventArgs)
    Public Delegate Sub getLegacyObjectTypesCompletedEventHandler(ByVal sender As Object, ByVal e As getLegacyObjectTypesCompletedEventArgs)
    Public Delegate Sub getLegacyObjectsForDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As getLegacyObjectsForDocumentCompletedEventArgs)
    Public Delegate Sub getLinkLogForNodeCompletedEventHandler(ByVal sender As Object, ByVal e As getLinkLogForNodeCompletedEventArgs)
    Public Delegate Sub getLinkLogsCompletedEventHandler(ByVal sender As Object, ByVal e As getLinkLogsCompletedEventArgs)
    Public Delegate Sub getLinkTypesCompletedEventHandler(ByVal sender As Object, ByVal e As getLinkTypesCompletedEventArgs)
    Public Delegate Sub getLinkedDesignMapNodesCompletedEventHandler(ByVal sender As Object, ByVal e As getLinkedDesignMapNodesCompletedEventArgs)
    Public Delegate Sub getNewerNodesCompletedEventHandler(ByVal sender As Object, ByVal e As getNewerNodesCompletedEventArgs)
    Public Delegate Sub getNodeInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getNodeInfoCompletedEventArgs)
    Public Delegate Sub getNodeStatusesCompletedEventHandler(ByVal sender As Object, ByVal e As getNodeStatusesCompletedEventArgs)
    Public Delegate Sub getNodeTypesCompletedEventHandler(ByVal sender As Object, ByVal e As getNodeTypesCompletedEventArgs)
    Public Delegate Sub getPathCompletedEventHandler(ByVal sender As Object, ByVal e As getPathCompletedEventArgs)
    Public Delegate Sub getProjectDataCompletedEventHandler(ByVal sender As Object, ByVal e As getProjectDataCompletedEventArgs)
    Public Delegate Sub getRelatedMapsCompletedEventHandler(ByVal sender As Object, ByVal e As getRelatedMapsCompletedEventArgs)
    Public Delegate Sub getRuleCompletedEventHandler(ByVal sender As Object, ByVal e As getRuleCompletedEventArgs)
    Public Delegate Sub getRuleFoldersCompletedEventHandler(ByVal sender As Object, ByVal e As getRuleFoldersCompletedEventArgs)
    Public Delegate Sub getRuleTypeCompletedEventHandler(ByVal sender As Object, ByVal e As getRuleTypeCompletedEventArgs)
    Public Delegate Sub getRulesCompletedEventHandler(ByVal sender As Object, ByVal e As getRulesCompletedEventArgs)
    Public Delegate Sub getRulesInFolderCompletedEventHandler(ByVal sender As Object, ByVal e As getRulesInFolderCompletedEventArgs)
    ''' <summary>
    ''' Handler for getServerStatus completion. Its Result is an Integer that reads as 0 when the
    ''' reply element is Nothing.
    ''' </summary>
    Public Delegate Sub getServerStatusCompletedEventHandler(ByVal sender As Object, ByVal e As getServerStatusCompletedEventArgs)
    Public Delegate Sub getUserByEmailCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByEmailCompletedEventArgs)
    Public Delegate Sub getUserByIDCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByIDCompletedEventArgs)
    Public Delegate Sub getUsersCompletedEventHandler(ByVal sender As Object, ByVal e As getUsersCompletedEventArgs)
    Public Delegate Sub getViewCompletedEventHandler(ByVal sender As Object, ByVal e As getViewCompletedEventArgs)
    Public Delegate Sub logLinkCompletedEventHandler(ByVal sender As Object, ByVal e As logLinkCompletedEventArgs)
    Public Delegate Sub prepareKnowledgeStoreCompletedEventHandler(ByVal sender As Object, ByVal e As prepareKnowledgeStoreCompletedEventArgs)
    Public Delegate Sub removeAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As removeAccessEntryCompletedEventArgs)
    Public Delegate Sub removeCPMNodeCompletedEventHandler(ByVal sender As Object, ByVal e As removeCPMNodeCompletedEventArgs)
    Public Delegate Sub removeContainerCompletedEventHandler(ByVal sender As Object, ByVal e As removeContainerCompletedEventArgs)
    Public Delegate Sub removeContainerTreeNodeCompletedEventHandler(ByVal sender As Object, ByVal e As removeContainerTreeNodeCompletedEventArgs)
    Public Delegate Sub removeDesignMapCompletedEventHandler(ByVal sender As Object, ByVal e As removeDesignMapCompletedEventArgs)
    Public Delegate Sub removeDesignMapAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As removeDesignMapAccessEntryCompletedEventArgs)
    Public Delegate Sub removeDesignMapLinkCompletedEventHandler(ByVal sender As Object, ByVal e As removeDesignMapLinkCompletedEventArgs)
    Public Delegate Sub removeDesignMapNodeCompletedEventHandler(ByVal sender As Object, ByVal e As removeDesignMapNodeCompletedEventArgs)
    Public Delegate Sub removeDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As removeDocumentCompletedEventArgs)
    Public Delegate Sub removeDocumentAttributeCompletedEventHandler(ByVal sender As Object, ByVal e As removeDocumentAttributeCompletedEventArgs)
    Public Delegate Sub removeGroupCompletedEventHandler(ByVal sender As Object, ByVal e As removeGroupCompletedEventArgs)
    Public Delegate Sub removeKeywordActionCompletedEventHandler(ByVal sender As Object, ByVal e As removeKeywordActionCompletedEventArgs)
    Public Delegate Sub removeKnowledgeStoreCompletedEventHandler(ByVal sender As Object, ByVal e As removeKnowledgeStoreCompletedEventArgs)
    Public Delegate Sub removeKnowledgeStore2CompletedEventHandler(ByVal sender As Object, ByVal e As removeKnowledgeStore2CompletedEventArgs)
    Public Delegate Sub removeLinkActionCompletedEventHandler(ByVal sender As Object, ByVal e As removeLinkActionCompletedEventArgs)
    Public Delegate Sub removeLinkTypeCompletedEventHandler(ByVal sender As Object, ByVal e As removeLinkTypeCompletedEventArgs)
    Public Delegate Sub removeNodeFromViewCompletedEventHandler(ByVal sender As Object, ByVal e As removeNodeFromViewCompletedEventArgs)
    Public Delegate Sub removeNodeStatusCompletedEventHandler(ByVal sender As Object, ByVal e As removeNodeStatusCompletedEventArgs)
    Public Delegate Sub removeNodeTypeCompletedEventHandler(ByVal sender As Object, ByVal e As removeNodeTypeCompletedEventArgs)
    Public Delegate Sub removeRuleCompletedEventHandler(ByVal sender As Object, ByVal e As removeRuleCompletedEventArgs)
    Public Delegate Sub removeRuleAssociationCompletedEventHandler(ByVal sender As Object, ByVal e As removeRuleAssociationCompletedEventArgs)
    ''' <summary>
    ''' Handler for removeSASData completion. Its Result is a SASSyncData object rather than the
    ''' Boolean most remove handlers receive.
    ''' </summary>
    Public Delegate Sub removeSASDataCompletedEventHandler(ByVal sender As Object, ByVal e As removeSASDataCompletedEventArgs)
    Public Delegate Sub removeUserCompletedEventHandler(ByVal sender As Object, ByVal e As removeUserCompletedEventArgs)
    Public Delegate Sub removeViewCompletedEventHandler(ByVal sender As Object, ByVal e As removeViewCompletedEventArgs)
    Public Delegate Sub revertToLastCommitCompletedEventHandler(ByVal sender As Object, ByVal e As revertToLastCommitCompletedEventArgs)
    Public Delegate Sub searchCompletedEventHandler(ByVal sender As Object, ByVal e As searchCompletedEventArgs)
    Public Delegate Sub sendDocumentDataCompletedEventHandler(ByVal sender As Object, ByVal e As sendDocumentDataCompletedEventArgs)
    Public Delegate Sub setActionDataCompletedEventHandler(ByVal sender As Object, ByVal e As setActionDataCompletedEventArgs)
    Public Delegate Sub setAutomaticRootCompletedEventHandler(ByVal sender As Object, ByVal e As setAutomaticRootCompletedEventArgs)
    Public Delegate Sub setCPMParentCompletedEventHandler(ByVal sender As Object, ByVal e As setCPMParentCompletedEventArgs)
    Public Delegate Sub setContainerTreeNodeParentCompletedEventHandler(ByVal sender As Object, ByVal e As setContainerTreeNodeParentCompletedEventArgs)
    Public Delegate Sub setDesignMapNameCompletedEventHandler(ByVal sender As Object, ByVal e As setDesignMapNameCompletedEventArgs)
    Public Delegate Sub setNamingSchemeCompletedEventHandler(ByVal sender As Object, ByVal e As setNamingSchemeCompletedEventArgs)
    Public Delegate Sub setNodeRevisionCompletedEventHandler(ByVal sender As Object, ByVal e As setNodeRevisionCompletedEventArgs)
    Public Delegate Sub setNodeTypeCompletedEventHandler(ByVal sender As Object, ByVal e As setNodeTypeCompletedEventArgs)
    Public Delegate Sub syncProjectDataCompletedEventHandler(ByVal sender As Object, ByVal e As syncProjectDataCompletedEventArgs)
    Public Delegate Sub syncToLiveServerCompletedEventHandler(ByVal sender As Object, ByVal e As syncToLiveServerCompletedEventArgs)
    Public Delegate Sub transferOwnerCompletedEventHandler(ByVal sender As Object, ByVal e As transferOwnerCompletedEventArgs)
    Public Delegate Sub uncheckOutDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As uncheckOutDocumentCompletedEventArgs)
    Public Delegate Sub updateAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As updateAccessEntryCompletedEventArgs)
    Public Delegate Sub updateDesignMapAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As updateDesignMapAccessEntryCompletedEventArgs)
    Public Delegate Sub updateDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As updateDocumentCompletedEventArgs)
    Public Delegate Sub updateDocumentAttributeCompletedEventHandler(ByVal sender As Object, ByVal e As updateDocumentAttributeCompletedEventArgs)
    Public Delegate Sub updateFormattedDisplayTextCompletedEventHandler(ByVal sender As Object, ByVal e As updateFormattedDisplayTextCompletedEventArgs)
    Public Delegate Sub updateKnowledgeStoreCompletedEventHandler(ByVal sender As Object, ByVal e As updateKnowledgeStoreCompletedEventArgs)
    Public Delegate Sub updateLinkTypeCompletedEventHandler(ByVal sender As Object, ByVal e As updateLinkTypeCompletedEventArgs)
    Public Delegate Sub updateParameterCompletedEventHandler(ByVal sender As Object, ByVal e As updateParameterCompletedEventArgs)
    Public Delegate Sub updateRuleCompletedEventHandler(ByVal sender As Object, ByVal e As updateRuleCompletedEventArgs)

    ''' <summary>
    ''' Wraps the outcome of one asynchronous call whose reply is a single DesignMapLinkType. The
    ''' base AsyncCompletedEventArgs holds the error, cancellation flag and user state, and this
    ''' class adds only the raw reply array. Every completion-argument class below follows this same
    ''' layout, differing only in the type that Result returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addLinkTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw reply values for the call, held as the same array the constructor received rather
        ''' than a copy. Only element 0 is ever read, so any further elements are ignored. The array
        ''' may be Nothing or empty when the call failed or was cancelled, because Result checks for
        ''' failure before indexing it.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend, so only code in this assembly can build one; outside code receives instances
        ''' through the completion event. Error, cancellation and user state are handed to the base
        ''' class, which exposes them as Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stores the array reference as given. A caller that later changes element 0 of the
            ' array it passed would change what Result returns.
            Me.results = results
        End Sub

        ''' <summary>
        ''' The typed reply. A handler should check Error and Cancelled before reading this, because
        ''' the getter throws in both cases and keeps throwing on every read.
        ''' </summary>
        Public ReadOnly Property Result() As DesignMapLinkType
            Get
                ' Must run before the array is touched. If Error is set it throws a
                ' TargetInvocationException wrapping that error, and if Cancelled is True it
                ' throws an InvalidOperationException. Without this step a failed call could
                ' surface as a misleading NullReferenceException or IndexOutOfRangeException from
                ' results(0).
                Me.RaiseExceptionIfNecessary
                ' Element 0 is converted to DesignMapLinkType. Nothing passes through as Nothing,
                ' and an object of another type throws InvalidCastException, so a handler can
                ' receive Nothing even on success.
                Return CType(Me.results(0),DesignMapLinkType)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for a call that answers with one LinkLog. The Result getter checks
    ''' Error and Cancelled before it reads the reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addLogLinkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LinkLog
            Get
                Me.RaiseExceptionIfNecessary
                ' For results = {Nothing} this returns Nothing without error. A non-LinkLog
                ' element makes the conversion throw InvalidCastException.
                Return CType(Me.results(0),LinkLog)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for a call whose reply is a single DesignMapNode, kept in element 0 of
    ''' the reply array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reading this on a failed or cancelled call throws, so the value is only reachable after
        ''' a completed, uncancelled call.
        ''' </summary>
        Public ReadOnly Property Result() As DesignMapNode
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMapNode. A Nothing element gives a Nothing node
                ' rather than an exception.
                Return CType(Me.results(0),DesignMapNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for the addNodeRevision call. Like addNode, the reply is one
    ''' DesignMapNode, not a revision object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addNodeRevisionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode
            Get
                Me.RaiseExceptionIfNecessary
                ' Same conversion as the addNode reply. Element 0 must be a DesignMapNode or
                ' Nothing, and anything else raises InvalidCastException.
                Return CType(Me.results(0),DesignMapNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for the plural addNodeRevisions call. The reply is an array of
    ''' DesignMapNode held as a single object in element 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addNodeRevisionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Returns the array itself. Callers that iterate it should allow for Nothing as well as a
        ''' zero-length array.
        ''' </summary>
        Public ReadOnly Property Result() As DesignMapNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' The whole DesignMapNode array is stored as element 0; the other elements of
                ' results are not its members. An element 0 that is an array of some other element
                ' type fails the conversion with InvalidCastException.
                Return CType(Me.results(0),DesignMapNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for adding a node status. The reply is one NodeStatus.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addNodeStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As NodeStatus
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to NodeStatus. This is reached only after the error and
                ' cancellation check above has passed.
                Return CType(Me.results(0),NodeStatus)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for addNodeToView. The reply is the DesignMapNode rather than a view
    ''' object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addNodeToViewCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing reply yields Nothing, so a handler should test the node before using
                ' it.
                Return CType(Me.results(0),DesignMapNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for adding a node type. The reply is one NodeType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addNodeTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As NodeType
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to NodeType. A value of another type throws
                ' InvalidCastException inside the getter, which the handler sees as an exception
                ' from Result.
                Return CType(Me.results(0),NodeType)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for addParameter. The reply is one Parameter object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addParameterCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Parameter
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Parameter. Nothing is returned as Nothing.
                Return CType(Me.results(0),Parameter)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for addRule. The reply is the Rule object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addRuleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Rule
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Rule. Because the getter throws on error or cancellation,
                ' a caller that only wants to log failures should read Error instead of Result.
                Return CType(Me.results(0),Rule)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for addRuleAssociation, whose reply is a Boolean flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addRuleAssociationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Boolean result. Under the conversion used below, a missing reply and a False reply read
        ''' the same.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' With Option Strict Off this CType goes through Visual Basic's runtime
                ' conversion. results = {True} gives True, results = {Nothing} gives False rather
                ' than an exception, and a String element such as "True" is parsed.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for addUser. The reply is one User.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As User
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to User. A Nothing reply passes through as Nothing.
                Return CType(Me.results(0),User)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for addView. The reply is one DesignView.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addViewCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignView
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignView. This runs only when Error is Nothing and
                ' Cancelled is False.
                Return CType(Me.results(0),DesignView)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for bogusMethod. The reply is one NodeRevision.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class bogusMethodCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As NodeRevision
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to NodeRevision. Nothing yields Nothing, and a mismatched
                ' type throws InvalidCastException.
                Return CType(Me.results(0),NodeRevision)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for checkInDocument. The reply is a DocumentDataResponse, the same
    ''' reply type as checkOutDocument, getDocumentData and sendDocumentData.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class checkInDocumentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocumentDataResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DocumentDataResponse. Any status the reply carries is read
                ' from the returned object; this getter adds no checks beyond error and
                ' cancellation.
                Return CType(Me.results(0),DocumentDataResponse)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for checkOutDocument. The reply is a DocumentDataResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class checkOutDocumentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocumentDataResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Same conversion as the check-in reply. Element 0 must be a DocumentDataResponse
                ' or Nothing.
                Return CType(Me.results(0),DocumentDataResponse)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for checkRule. The reply is an array of RuleLogEntry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class checkRuleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RuleLogEntry()
            Get
                Me.RaiseExceptionIfNecessary
                ' The RuleLogEntry array occupies element 0 as a single object. A Nothing reply
                ' comes back as a Nothing array, not an empty one.
                Return CType(Me.results(0),RuleLogEntry())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for checkRuleByID. Its reply has the same RuleLogEntry array type as
    ''' checkRule.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class checkRuleByIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RuleLogEntry()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a RuleLogEntry array. An array of any other element type
                ' throws InvalidCastException here.
                Return CType(Me.results(0),RuleLogEntry())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for checkRulesByAssociation, again returning a RuleLogEntry array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class checkRulesByAssociationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RuleLogEntry()
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only after the error and cancellation check. Callers should test the
                ' array for Nothing before reading its Length.
                Return CType(Me.results(0),RuleLogEntry())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for commitComponent. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class commitComponentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Boolean conversion through the Visual Basic runtime. A Nothing element reads as
                ' False, so False here does not prove that the reply contained a value.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for commitDesignMap. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class commitDesignMapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' results = {False} and results = {Nothing} both give False. Only a reply that
                ' converts to True gives True.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for commitNode, whose Boolean reply is read from element 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class commitNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Same Boolean conversion as the other commit calls. Cancellation throws
                ' InvalidOperationException before this line is reached.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for documentAttributeSearch. The reply is an array of Document.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class documentAttributeSearchCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Document()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 holds the Document array. Nothing is returned as Nothing and must be
                ' told apart from an empty result set by the caller.
                Return CType(Me.results(0),Document())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for downloadLiveServerData. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class downloadLiveServerDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. A Nothing element gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for the dummy call. The reply is one DownloadLiveServerDataRequest
    ''' object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class dummyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DownloadLiveServerDataRequest
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to DownloadLiveServerDataRequest. A mismatched type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DownloadLiveServerDataRequest)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAccessEntriesForProject. The reply is an array of AccessEntry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAccessEntriesForProjectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As AccessEntry()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the AccessEntry array stored in element 0, or Nothing if the reply was
                ' Nothing.
                Return CType(Me.results(0),AccessEntry())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAccessEntriesForUser. The reply type matches the project
    ''' variant, an AccessEntry array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAccessEntriesForUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As AccessEntry()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to an AccessEntry array. This runs only when the call
                ' completed without error or cancellation.
                Return CType(Me.results(0),AccessEntry())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAccessEntry. The reply is a single AccessEntry rather than an
    ''' array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAccessEntryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As AccessEntry
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to AccessEntry. Nothing passes through unchanged.
                Return CType(Me.results(0),AccessEntry)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getActionData. The reply is a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getActionDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' String conversion through the Visual Basic runtime. Nothing stays Nothing, and a
                ' non-string value such as the Integer 5 would become "5" rather than throwing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getActionsForKeyword. The reply is an array of LinkAction.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getActionsForKeywordCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LinkAction()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 holds the LinkAction array. A Nothing reply gives Nothing, not a
                ' zero-length array.
                Return CType(Me.results(0),LinkAction())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getActionsForLink. Like the keyword variant, the reply is a
    ''' LinkAction array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getActionsForLinkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LinkAction()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a LinkAction array. Error and cancellation have already
                ' been ruled out by the line above.
                Return CType(Me.results(0),LinkAction())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getActiveNodes. The reply is a DesignMapNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getActiveNodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignMapNode array. An array of another element type
                ' throws InvalidCastException.
                Return CType(Me.results(0),DesignMapNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAffected. The reply is one DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAffectedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMap. A Nothing reply is returned as Nothing.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAffecting. The reply is one DesignMap, the same type as
    ''' getAffected.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAffectingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to DesignMap. This is read only after the failure check.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAllRuleTypes. The reply is a RuleType array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAllRuleTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RuleType()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the RuleType array held in element 0. Callers should allow for Nothing.
                Return CType(Me.results(0),RuleType())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getAllViews. The reply is a DesignView array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAllViewsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignView()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignView array. A mismatched element type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DesignView())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getCPMNodes. The reply is a CPMTreeNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getCPMNodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CPMTreeNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a CPMTreeNode array. Nothing is returned as Nothing.
                Return CType(Me.results(0),CPMTreeNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getCTNSByDesignNodeID. The reply is a ContainerTreeNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getCTNSByDesignNodeIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As ContainerTreeNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a ContainerTreeNode array, the same reply type as
                ' getContainerTreeFolders and getContainerTreeNodeContent.
                Return CType(Me.results(0),ContainerTreeNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getClosure. The reply is one DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getClosureCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMap. Reading Result on a cancelled call throws
                ' InvalidOperationException before this line.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getClosure2. Its reply type, DesignMap, matches getClosure.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getClosure2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to DesignMap. Nothing passes through unchanged.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getComponent. The reply is returned as a DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getComponentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMap. A value of another type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getContainerTreeFolders. The reply is a ContainerTreeNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getContainerTreeFoldersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As ContainerTreeNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the ContainerTreeNode array from element 0, or Nothing.
                Return CType(Me.results(0),ContainerTreeNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getContainerTreeNodeContent, which also replies with a
    ''' ContainerTreeNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getContainerTreeNodeContentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As ContainerTreeNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a ContainerTreeNode array. This is reached only after the
                ' error and cancellation check.
                Return CType(Me.results(0),ContainerTreeNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMap. The reply is one DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMap. A Nothing reply is returned as Nothing.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMapAccessEntries. The reply is a DesignMapAccessEntry
    ''' array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapAccessEntriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapAccessEntry()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 holds the DesignMapAccessEntry array. A mismatched array type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DesignMapAccessEntry())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMapAccessEntry. The reply is a single
    ''' DesignMapAccessEntry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapAccessEntryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapAccessEntry
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMapAccessEntry. Nothing passes through unchanged.
                Return CType(Me.results(0),DesignMapAccessEntry)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMapByID. The reply is one DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapByIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to DesignMap. This runs only when Error is Nothing and
                ' Cancelled is False.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMapLinks. The reply is a DesignMapLink array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapLinksCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapLink()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a DesignMapLink array. Nothing is returned as Nothing.
                Return CType(Me.results(0),DesignMapLink())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMapNodeRevisions. The reply is a DesignMapNodeRevision
    ''' array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapNodeRevisionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNodeRevision()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignMapNodeRevision array. An array of another
                ' element type throws InvalidCastException.
                Return CType(Me.results(0),DesignMapNodeRevision())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMaps. The reply is a DesignMap array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the DesignMap array from element 0. Callers should test it for Nothing
                ' before iterating.
                Return CType(Me.results(0),DesignMap())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignMapsForNode, also replying with a DesignMap array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignMapsForNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignMap array, read only after the failure check.
                Return CType(Me.results(0),DesignMap())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDesignViewsForNode. The reply is a DesignView array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDesignViewsForNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignView()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a DesignView array. Nothing passes through unchanged.
                Return CType(Me.results(0),DesignView())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDocsEditInfo. The reply is a DocEditInfo array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDocsEditInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocEditInfo()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DocEditInfo array. A mismatched type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DocEditInfo())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDocument. The reply is one Document.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDocumentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Document
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Document. A Nothing reply is returned as Nothing.
                Return CType(Me.results(0),Document)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getKnowledgeStore. The reply is one KnowledgeStore.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getKnowledgeStoreCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As KnowledgeStore
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to KnowledgeStore. This runs only after the error and
                ' cancellation check.
                Return CType(Me.results(0),KnowledgeStore)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDocumentAttributeTypes. The reply is a DocumentAttributeType
    ''' array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDocumentAttributeTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocumentAttributeType()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a DocumentAttributeType array. Nothing passes through
                ' unchanged.
                Return CType(Me.results(0),DocumentAttributeType())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDocumentData. The reply is a DocumentDataResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDocumentDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocumentDataResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to DocumentDataResponse. A value of another type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DocumentDataResponse)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDocumentHistory. The reply is a DocumentRevision array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDocumentHistoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocumentRevision()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the DocumentRevision array from element 0. Any ordering of revisions
                ' comes from the reply itself, since this getter does not sort.
                Return CType(Me.results(0),DocumentRevision())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getDocuments. The reply is a Document array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDocumentsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Document()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a Document array. Nothing is returned as Nothing.
                Return CType(Me.results(0),Document())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getGroups. The reply is a String array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getGroupsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a String array. Unlike the single-String replies, this is
                ' an array cast, so an element 0 that is not a String array throws
                ' InvalidCastException rather than being turned into text.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getHash. The reply type is named hashtable exactly as written;
    ''' Visual Basic resolves type names without regard to case.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getHashCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As hashtable
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to the hashtable type. Nothing passes through unchanged.
                Return CType(Me.results(0),hashtable)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getKnowledgeStores. The reply is a KnowledgeStore array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getKnowledgeStoresCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As KnowledgeStore()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the KnowledgeStore array from element 0, or Nothing.
                Return CType(Me.results(0),KnowledgeStore())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLatestDesignMap. The reply is one DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLatestDesignMapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMap. This is read only after the error and
                ' cancellation check.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLatestNodes. The reply is a DesignMapNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLatestNodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignMapNode array. A mismatched element type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DesignMapNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLegacyObject. The reply is one LegacyObject.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLegacyObjectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LegacyObject
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to LegacyObject. A Nothing reply is returned as Nothing.
                Return CType(Me.results(0),LegacyObject)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLegacyObjectByName. Its reply type, LegacyObject, matches the
    ''' lookup above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLegacyObjectByNameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LegacyObject
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to LegacyObject. A handler gets Nothing, not an exception,
                ' when the reply holds Nothing.
                Return CType(Me.results(0),LegacyObject)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLegacyObjectType. The reply is one LegacyObjectType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLegacyObjectTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LegacyObjectType
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to LegacyObjectType. This runs only after the failure check.
                Return CType(Me.results(0),LegacyObjectType)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLegacyObjectTypes. The reply is a LegacyObjectType array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLegacyObjectTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LegacyObjectType()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a LegacyObjectType array. Nothing passes through
                ' unchanged.
                Return CType(Me.results(0),LegacyObjectType())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLegacyObjectsForDocument. The reply is a LegacyObject array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLegacyObjectsForDocumentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LegacyObject()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a LegacyObject array. An array of another element type
                ' throws InvalidCastException.
                Return CType(Me.results(0),LegacyObject())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLinkLogForNode. The reply is a LinkLog array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLinkLogForNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LinkLog()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a LinkLog array. Nothing is returned as Nothing.
                Return CType(Me.results(0),LinkLog())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLinkLogs, also replying with a LinkLog array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLinkLogsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LinkLog()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a LinkLog array. This is read only after the error and
                ' cancellation check.
                Return CType(Me.results(0),LinkLog())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLinkTypes. The reply is a DesignMapLinkType array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLinkTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapLinkType()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignMapLinkType array. Nothing passes through
                ' unchanged.
                Return CType(Me.results(0),DesignMapLinkType())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getLinkedDesignMapNodes. The reply is a DesignMapNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLinkedDesignMapNodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a DesignMapNode array. A mismatched type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DesignMapNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getNewerNodes. The reply is a DesignMapNode array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getNewerNodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a DesignMapNode array. Callers should allow for Nothing.
                Return CType(Me.results(0),DesignMapNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getNodeInfo. The reply is a DesignMapNode array even though the
    ''' name is singular.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getNodeInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMapNode()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a DesignMapNode array, so a handler expecting a single
                ' node must index into it, after checking for Nothing.
                Return CType(Me.results(0),DesignMapNode())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getNodeStatuses. The reply is a NodeStatus array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getNodeStatusesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As NodeStatus()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a NodeStatus array. Nothing is returned as Nothing.
                Return CType(Me.results(0),NodeStatus())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getNodeTypes. The reply is a NodeType array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getNodeTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As NodeType()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a NodeType array. This runs only after the failure check.
                Return CType(Me.results(0),NodeType())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getPath. The reply is a DesignMap.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getPathCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to DesignMap. Nothing passes through unchanged.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getProjectData. The reply is a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getProjectDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' String conversion through the Visual Basic runtime. Nothing stays Nothing, and a
                ' non-string value is turned into its text rather than rejected.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getRelatedMaps. The reply is a DesignMap array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getRelatedMapsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a DesignMap array. A mismatched array type throws
                ' InvalidCastException.
                Return CType(Me.results(0),DesignMap())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getRule. The reply is one Rule.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getRuleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Rule
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Rule. A Nothing reply is returned as Nothing.
                Return CType(Me.results(0),Rule)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getRuleFolders. The reply is a Rule array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getRuleFoldersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Rule()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a Rule array, the same reply type as getRules and
                ' getRulesInFolder.
                Return CType(Me.results(0),Rule())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getRuleType. The reply is one RuleType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getRuleTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RuleType
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to RuleType. This runs only when the call neither failed nor
                ' was cancelled.
                Return CType(Me.results(0),RuleType)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getRules. The reply is a Rule array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getRulesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Rule()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to a Rule array. Nothing passes through unchanged.
                Return CType(Me.results(0),Rule())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getRulesInFolder. The reply is a Rule array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getRulesInFolderCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Rule()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a Rule array. An array of another element type throws
                ' InvalidCastException.
                Return CType(Me.results(0),Rule())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getServerStatus. The reply is an Integer, the only numeric reply in
    ''' this file.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getServerStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Integer result. A missing reply reads as 0, so 0 cannot be told apart from an absent
        ''' value.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' Converted by the Visual Basic runtime. results = {7} gives 7, results =
                ' {Nothing} gives 0, and a String element such as "3" parses to 3. A value that
                ' cannot convert throws.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getUserByEmail. The reply is one User.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getUserByEmailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As User
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to User. A Nothing reply is returned as Nothing, so a
                ' handler should test for it before use.
                Return CType(Me.results(0),User)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getUserByID. Its reply type, User, matches the e-mail lookup.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getUserByIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As User
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to User. This is read only after the error and cancellation
                ' check.
                Return CType(Me.results(0),User)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getUsers. The reply is a User array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getUsersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As User()
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to a User array. Nothing passes through unchanged.
                Return CType(Me.results(0),User())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for getView. The reply is a DesignMap, not a DesignView.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getViewCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DesignMap. A DesignView element here would throw
                ' InvalidCastException unless that type converts to DesignMap.
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for logLink. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class logLinkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Boolean conversion through the Visual Basic runtime. A Nothing element reads as
                ' False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for prepareKnowledgeStore. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class prepareKnowledgeStoreCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' results = {True} gives True; results = {Nothing} gives False without an
                ' exception.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeAccessEntry. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeAccessEntryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. A cancelled call throws before this line, so
                ' False here comes only from a completed call.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeCPMNode. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeCPMNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. Nothing reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeContainer. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeContainerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. This is reached only after the failure check.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeContainerTreeNode. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeContainerTreeNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Boolean conversion of element 0. A String element such as "False" is parsed
                ' rather than rejected.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeDesignMap. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeDesignMapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. A missing value reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeDesignMapAccessEntry. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeDesignMapAccessEntryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean, read only when Error is Nothing and Cancelled is
                ' False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeDesignMapLink. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeDesignMapLinkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. Nothing reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeDesignMapNode. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeDesignMapNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. A value that cannot convert throws from inside
                ' the Result getter.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeDocument. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeDocumentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. results = {Nothing} gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeDocumentAttribute. Unlike the other remove calls, the reply
    ''' is a Document rather than a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeDocumentAttributeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Document
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Document. A Nothing reply is returned as Nothing rather
                ' than as False.
                Return CType(Me.results(0),Document)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeGroup. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeGroupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. This runs only after the failure check.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeKeywordAction. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeKeywordActionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. Nothing reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeKnowledgeStore. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeKnowledgeStoreCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. A missing value reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeKnowledgeStore2, which has the same Boolean reply shape as
    ''' removeKnowledgeStore.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeKnowledgeStore2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean, read only after the error and cancellation
                ' check.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeLinkAction. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeLinkActionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. Nothing reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeLinkType. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeLinkTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. A String element is parsed rather than rejected.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeNodeFromView. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeNodeFromViewCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. This runs only when the call was neither failed
                ' nor cancelled.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeNodeStatus. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeNodeStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. results = {Nothing} gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeNodeType. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeNodeTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. A missing value reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeRule. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeRuleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean, read only after the failure check.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeRuleAssociation. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeRuleAssociationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. Nothing reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeSASData. The reply is a SASSyncData object rather than a
    ''' Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeSASDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As SASSyncData
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to SASSyncData. Nothing passes through as Nothing, and a
                ' mismatched type throws InvalidCastException.
                Return CType(Me.results(0),SASSyncData)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeUser. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. A missing value reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for removeView. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeViewCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean, read only after the error and cancellation
                ' check.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for revertToLastCommit. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class revertToLastCommitCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. results = {Nothing} gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for search. The reply is one NodeSearchResults object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class searchCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As NodeSearchResults
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to NodeSearchResults. A Nothing reply is returned as
                ' Nothing, so a handler should test it before reading any hits.
                Return CType(Me.results(0),NodeSearchResults)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for sendDocumentData. The reply is a DocumentDataResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendDocumentDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As DocumentDataResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to DocumentDataResponse. This is reached only after the
                ' failure check.
                Return CType(Me.results(0),DocumentDataResponse)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setActionData. The reply is a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setActionDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' String conversion through the Visual Basic runtime. Nothing stays Nothing, and
                ' other values are turned into text.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setAutomaticRoot. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setAutomaticRootCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. Nothing reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setCPMParent. The reply is one CPMTreeNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setCPMParentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CPMTreeNode
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to CPMTreeNode. Nothing passes through unchanged.
                Return CType(Me.results(0),CPMTreeNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setContainerTreeNodeParent. The reply is one ContainerTreeNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setContainerTreeNodeParentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As ContainerTreeNode
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to ContainerTreeNode. A mismatched type throws
                ' InvalidCastException.
                Return CType(Me.results(0),ContainerTreeNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setDesignMapName. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setDesignMapNameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. A missing value reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setNamingScheme. The reply is a Document rather than a flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setNamingSchemeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Document
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Document, read only when the call neither failed nor was
                ' cancelled.
                Return CType(Me.results(0),Document)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setNodeRevision. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setNodeRevisionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 to Boolean. results = {Nothing} gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for setNodeType. The reply is a Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class setNodeTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 converted to Boolean. As in every class here, this runs only after the
                ' error and cancellation check, so it never indexes a reply array from a failed
                ' call.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

End Namespace
