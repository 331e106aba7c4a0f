Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NorteVoIFBinding", [Namespace]:="com.evsator.server:ZenteBex"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(OldIDNewID)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(NodeTypeAttribute)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(LinkTypeAttribute)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(DefaultLinkType)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(mapEntry)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(DocumentRevision)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(DocumentAttributeType)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(RuleLogEntry)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(EventAnswer)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(DesignMapNodeRevision))>  _
    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The SoapInclude list on this class lets XmlSerializer recognise each listed type in
        ''' SOAP-encoded messages. A type missing from it cannot be written or read when it appears
        ''' where its base type or Object is declared. This class inherits from
        ''' SoapHttpClientProtocol, so Url, Credentials, UseDefaultCredentials and Timeout come from
        ''' that base class and are set per instance. DebuggerStepThrough makes the debugger step
        ''' over every member here rather than into it.
        ''' </summary>
        Private addAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each field declared like this holds a SendOrPostCallback, a delegate that takes one
        ''' Object argument and returns nothing. That is the shape SynchronizationContext.Post and
        ''' Send accept. Until some member of ZenteBex assigns the field, it holds Nothing. Calling
        ''' Invoke on it then throws NullReferenceException, so any code that runs it must assign it
        ''' first or test it with IsNot Nothing.
        ''' </summary>
        Private addCPMNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' ZenteBex is declared Partial, so this Private field can be read and assigned from every
        ''' part of the class, in any file. No other type can reach it, including a class that
        ''' inherits from ZenteBex, because Private does not extend to derived types.
        ''' </summary>
        Private addContainerOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' These are instance fields, so two ZenteBex proxies hold separate callbacks. Assigning
        ''' addContainerTreeNodeOperationCompleted on one instance leaves the same field on another
        ''' instance still Nothing.
        ''' </summary>
        Private addContainerTreeNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addDesignMapOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addDesignMapAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' addDesignMapLinkOperationCompleted and addDesignMapNodeOperationCompleted share the same
        ''' type. Storing a callback in the wrong one of the pair compiles without any warning, and
        ''' only the name tells them apart.
        ''' </summary>
        Private addDesignMapLinkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addDesignMapNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The link between addDocEditInfoOperationCompleted and the event addDocEditInfoCompleted
        ''' is only their shared name stem. The compiler enforces no tie between them, so renaming
        ''' one leaves the other untouched.
        ''' </summary>
        Private addDocEditInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addDocumentAttributeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' A SendOrPostCallback is a multicast delegate. If code combines two methods into this
        ''' field with Delegate.Combine, both run on each invocation, in the order they were
        ''' combined. An exception from the first stops the second from running.
        ''' </summary>
        Private addGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addKeywordActionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addKnowledgeStoreOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Option Strict Off, set at the top of this file, does not loosen these declarations,
        ''' because each one names its type explicitly. It only changes how expressions in the file
        ''' are checked, allowing late binding and implicit narrowing conversions.
        ''' </summary>
        Private addLegacyObjectTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addLinkActionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addLinkTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addLogLinkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' addNodeRevisionOperationCompleted differs from addNodeRevisionsOperationCompleted below
        ''' by one final letter, and both have the same delegate type. Assigning or invoking the
        ''' wrong one is therefore not caught at compile time. A search for either name must match
        ''' the whole word.
        ''' </summary>
        Private addNodeRevisionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addNodeRevisionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addNodeStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addNodeToViewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addNodeTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' All fields here are Private and non-Shared, so the default value rule applies per
        ''' instance. A freshly constructed ZenteBex starts with addParameterOperationCompleted and
        ''' every other callback field set to Nothing.
        ''' </summary>
        Private addParameterOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addRuleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addRuleAssociationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private addViewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private bogusMethodOperationCompleted As System.Threading.SendOrPostCallback
        
        Private checkInDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private checkOutDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private checkRuleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' checkRuleOperationCompleted, checkRuleByIDOperationCompleted and
        ''' checkRulesByAssociationOperationCompleted are three independent slots. A value stored in
        ''' one is invisible through the other two, even though their names share the checkRule
        ''' stem.
        ''' </summary>
        Private checkRuleByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private checkRulesByAssociationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private commitComponentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private commitDesignMapOperationCompleted As System.Threading.SendOrPostCallback
        
        Private commitNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private documentAttributeSearchOperationCompleted As System.Threading.SendOrPostCallback
        
        Private doesNothingOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' downloadLiveServerDataOperationCompleted is separate from
        ''' syncToLiveServerOperationCompleted further down. Each keeps its own value, and clearing
        ''' one to Nothing leaves the other as it was.
        ''' </summary>
        Private downloadLiveServerDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dummyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAccessEntriesForProjectOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAccessEntriesForUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getActionDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getActionsForKeywordOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getActionsForLinkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getActiveNodesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAffectedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAffectingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAllRuleTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAllViewsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getCPMNodesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getCTNSByDesignNodeIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getClosureOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getClosure2OperationCompleted is a distinct field from getClosureOperationCompleted
        ''' above. The digit is part of the identifier, so code written for one name never touches
        ''' the other.
        ''' </summary>
        Private getClosure2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private getComponentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getContainerTreeFoldersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getContainerTreeNodeContentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapAccessEntriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getDesignMapByIDOperationCompleted, getDesignMapOperationCompleted and
        ''' getLatestDesignMapOperationCompleted are unrelated slots to the compiler. Their shared
        ''' word gives them no shared value.
        ''' </summary>
        Private getDesignMapByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapLinksOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapNodeRevisionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignMapsForNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDesignViewsForNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDocsEditInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getKnowledgeStoreOperationCompleted sits among the getDocument fields instead of in
        ''' alphabetical order. Fields are bound by name, not position, so moving this declaration
        ''' changes nothing about which callback any code uses.
        ''' </summary>
        Private getKnowledgeStoreOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDocumentAttributeTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDocumentDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDocumentHistoryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDocumentsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getHashOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getKnowledgeStoresOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLatestDesignMapOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLatestNodesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLegacyObjectOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getLegacyObjectByNameOperationCompleted and getLegacyObjectOperationCompleted share a
        ''' type and a name stem. Mixing them up compiles without error, so the suffix must be
        ''' checked by eye.
        ''' </summary>
        Private getLegacyObjectByNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLegacyObjectTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLegacyObjectTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLegacyObjectsForDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLinkLogForNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLinkLogsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLinkTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLinkedDesignMapNodesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getNewerNodesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getNodeInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getNodeStatusesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getNodeTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getPathOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getProjectDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getRelatedMapsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getRuleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getRuleFoldersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getRuleTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getRulesOperationCompleted and getRuleOperationCompleted differ by one letter, as do
        ''' getDocuments and getDocument above. The compiler treats each pair as unrelated fields of
        ''' the same type.
        ''' </summary>
        Private getRulesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getRulesInFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getServerStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getUserByEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getUserByIDOperationCompleted and getUserByEmailOperationCompleted are independent.
        ''' Assigning one leaves the other at whatever value it held, which is Nothing until
        ''' assigned.
        ''' </summary>
        Private getUserByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getUsersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getViewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private logLinkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private prepareKnowledgeStoreOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeCPMNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeContainerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeContainerTreeNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeDesignMapOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeDesignMapAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeDesignMapLinkOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeDesignMapNodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeDocumentAttributeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeKeywordActionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeKnowledgeStoreOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' removeKnowledgeStore2OperationCompleted and removeKnowledgeStoreOperationCompleted are
        ''' separate slots, kept apart only by the trailing digit.
        ''' </summary>
        Private removeKnowledgeStore2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeLinkActionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeLinkTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeNodeFromViewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeNodeStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeNodeTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeRuleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeRuleAssociationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeSASDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private removeViewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private revertToLastCommitOperationCompleted As System.Threading.SendOrPostCallback
        
        Private searchOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendDocumentDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setActionDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setAutomaticRootOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setCPMParentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' setContainerTreeNodeParentOperationCompleted and setCPMParentOperationCompleted follow
        ''' the same rule as every field here. Each holds its own delegate or Nothing, and nothing
        ''' links the two.
        ''' </summary>
        Private setContainerTreeNodeParentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setDesignMapNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setNamingSchemeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setNodeRevisionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setNodeTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private syncProjectDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private syncToLiveServerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private transferOwnerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private uncheckOutDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateDesignMapAccessEntryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateDocumentAttributeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateFormattedDisplayTextOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateKnowledgeStoreOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateLinkTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateParameterOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' updateRuleOperationCompleted is the last callback field declared. Anyone adding another
        ''' operation would need a new field of this type, declared anywhere in the class, plus a
        ''' matching event below if the pairing by name is to hold.
        ''' </summary>
        Private updateRuleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' A Boolean field starts as False, and only code in ZenteBex can change it because it is
        ''' Private. Nothing in these declarations reads or writes it. Any member of this class that
        ''' relies on it must allow for the False it holds before first assignment.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Each Completed event can be raised only from inside ZenteBex, because Visual Basic lets
        ''' no other type raise a declared event. RaiseEvent with no handler attached does nothing,
        ''' so a completion arrives with no effect if no handler is attached. Attach handlers with
        ''' AddHandler or WithEvents before starting the matching call, or that completion can be
        ''' missed. An attached handler keeps its subscriber reachable for as long as this proxy
        ''' instance is, so a form that subscribes should call RemoveHandler when it closes. Nothing
        ''' in these declarations fixes which thread a handler runs on. A handler that touches
        ''' Windows Forms controls must therefore make sure it is on the thread that created them
        ''' before doing so.
        ''' </summary>
        Public Event addAccessEntryCompleted As addAccessEntryCompletedEventHandler
        
        ''' <summary>
        ''' Declaring this event makes Visual Basic generate a hidden Private field named
        ''' addCPMNodeCompletedEvent, together with add and remove accessors. Any other member of
        ''' ZenteBex with that exact name, in any part of the partial class, fails to compile.
        ''' </summary>
        Public Event addCPMNodeCompleted As addCPMNodeCompletedEventHandler
        
        ''' <summary>
        ''' When the event is raised, attached handlers run one after another in the order they were
        ''' attached. An exception thrown by one handler stops the later handlers and propagates
        ''' back to the ZenteBex code that raised the event.
        ''' </summary>
        Public Event addContainerCompleted As addContainerCompletedEventHandler
        
        ''' <summary>
        ''' Attaching the same handler twice makes it run twice on each raise. RemoveHandler removes
        ''' only the most recently attached copy. After two AddHandler calls and one RemoveHandler,
        ''' the handler still runs once per raise.
        ''' </summary>
        Public Event addContainerTreeNodeCompleted As addContainerTreeNodeCompletedEventHandler
        
        ''' <summary>
        ''' RemoveHandler with a handler that is not attached leaves the handler list unchanged and
        ''' throws nothing. Calling it defensively, for example when a form closes, is therefore
        ''' harmless even if attaching never happened.
        ''' </summary>
        Public Event addDesignMapCompleted As addDesignMapCompletedEventHandler
        
        ''' <summary>
        ''' This event is declared As a delegate type rather than with a parameter list, so every
        ''' handler must match the signature of addDesignMapAccessEntryCompletedEventHandler.
        ''' Changing that delegate type changes what every attached handler has to accept.
        ''' </summary>
        Public Event addDesignMapAccessEntryCompleted As addDesignMapAccessEntryCompletedEventHandler
        
        Public Event addDesignMapLinkCompleted As addDesignMapLinkCompletedEventHandler
        
        ''' <summary>
        ''' Suppose a ZenteBex variable is declared WithEvents and its handlers are wired with
        ''' Handles. Reassigning that variable moves those handlers from the old instance to the new
        ''' one, and setting it to Nothing detaches them.
        ''' </summary>
        Public Event addDesignMapNodeCompleted As addDesignMapNodeCompletedEventHandler
        
        Public Event addDocEditInfoCompleted As addDocEditInfoCompletedEventHandler
        
        Public Event addDocumentCompleted As addDocumentCompletedEventHandler
        
        Public Event addDocumentAttributeCompleted As addDocumentAttributeCompletedEventHandler
        
        Public Event addGroupCompleted As addGroupCompletedEventHandler
        
        Public Event addKeywordActionCompleted As addKeywordActionCompletedEventHandler
        
        Public Event addKnowledgeStoreCompleted As addKnowledgeStoreCompletedEventHandler
        
        Public Event addLegacyObjectTypeCompleted As addLegacyObjectTypeCompletedEventHandler
        
        Public Event addLinkActionCompleted As addLinkActionCompletedEventHandler
        
        Public Event addLinkTypeCompleted As addLinkTypeCompletedEventHandler
        
        Public Event addLogLinkCompleted As addLogLinkCompletedEventHandler
        
        Public Event addNodeCompleted As addNodeCompletedEventHandler
        
        ''' <summary>
        ''' addNodeRevisionCompleted and addNodeRevisionsCompleted use different handler delegate
        ''' types. The compiler checks each handler against its own event's type, so a mismatch
        ''' shows up when AddHandler or Handles is compiled.
        ''' </summary>
        Public Event addNodeRevisionCompleted As addNodeRevisionCompletedEventHandler
        
        Public Event addNodeRevisionsCompleted As addNodeRevisionsCompletedEventHandler
        
        Public Event addNodeStatusCompleted As addNodeStatusCompletedEventHandler
        
        Public Event addNodeToViewCompleted As addNodeToViewCompletedEventHandler
        
        Public Event addNodeTypeCompleted As addNodeTypeCompletedEventHandler
        
        Public Event addParameterCompleted As addParameterCompletedEventHandler
        
        Public Event addRuleCompleted As addRuleCompletedEventHandler
        
        Public Event addRuleAssociationCompleted As addRuleAssociationCompletedEventHandler
        
        Public Event addUserCompleted As addUserCompletedEventHandler
        
        Public Event addViewCompleted As addViewCompletedEventHandler
        
        Public Event bogusMethodCompleted As bogusMethodCompletedEventHandler
        
        ''' <summary>
        ''' RemoveHandler matches delegates by target object and method. AddressOf on the same
        ''' method of the same object therefore removes a handler attached earlier with an identical
        ''' AddressOf expression.
        ''' </summary>
        Public Event checkInDocumentCompleted As checkInDocumentCompletedEventHandler
        
        Public Event checkOutDocumentCompleted As checkOutDocumentCompletedEventHandler
        
        Public Event checkRuleCompleted As checkRuleCompletedEventHandler
        
        Public Event checkRuleByIDCompleted As checkRuleByIDCompletedEventHandler
        
        Public Event checkRulesByAssociationCompleted As checkRulesByAssociationCompletedEventHandler
        
        Public Event commitComponentCompleted As commitComponentCompletedEventHandler
        
        Public Event commitDesignMapCompleted As commitDesignMapCompletedEventHandler
        
        Public Event commitNodeCompleted As commitNodeCompletedEventHandler
        
        Public Event documentAttributeSearchCompleted As documentAttributeSearchCompletedEventHandler
        
        Public Event doesNothingCompleted As doesNothingCompletedEventHandler
        
        Public Event downloadLiveServerDataCompleted As downloadLiveServerDataCompletedEventHandler
        
        Public Event dummyCompleted As dummyCompletedEventHandler
        
        Public Event getAccessEntriesForProjectCompleted As getAccessEntriesForProjectCompletedEventHandler
        
        Public Event getAccessEntriesForUserCompleted As getAccessEntriesForUserCompletedEventHandler
        
        Public Event getAccessEntryCompleted As getAccessEntryCompletedEventHandler
        
        Public Event getActionDataCompleted As getActionDataCompletedEventHandler
        
        Public Event getActionsForKeywordCompleted As getActionsForKeywordCompletedEventHandler
        
        Public Event getActionsForLinkCompleted As getActionsForLinkCompletedEventHandler
        
        Public Event getActiveNodesCompleted As getActiveNodesCompletedEventHandler
        
        ''' <summary>
        ''' A handler given as AddressOf a Shared method has no target object. Attaching it keeps no
        ''' instance reachable, unlike an instance method, whose object stays alive while the
        ''' handler is attached.
        ''' </summary>
        Public Event getAffectedCompleted As getAffectedCompletedEventHandler
        
        Public Event getAffectingCompleted As getAffectingCompletedEventHandler
        
        Public Event getAllRuleTypesCompleted As getAllRuleTypesCompletedEventHandler
        
        Public Event getAllViewsCompleted As getAllViewsCompletedEventHandler
        
        Public Event getCPMNodesCompleted As getCPMNodesCompletedEventHandler
        
        Public Event getCTNSByDesignNodeIDCompleted As getCTNSByDesignNodeIDCompletedEventHandler
        
        Public Event getClosureCompleted As getClosureCompletedEventHandler
        
        ''' <summary>
        ''' getClosure2Completed and getClosureCompleted are separate events with separate handler
        ''' lists. A handler attached to one never runs when the other is raised.
        ''' </summary>
        Public Event getClosure2Completed As getClosure2CompletedEventHandler
        
        Public Event getComponentCompleted As getComponentCompletedEventHandler
        
        Public Event getContainerTreeFoldersCompleted As getContainerTreeFoldersCompletedEventHandler
        
        Public Event getContainerTreeNodeContentCompleted As getContainerTreeNodeContentCompletedEventHandler
        
        Public Event getDesignMapCompleted As getDesignMapCompletedEventHandler
        
        Public Event getDesignMapAccessEntriesCompleted As getDesignMapAccessEntriesCompletedEventHandler
        
        Public Event getDesignMapAccessEntryCompleted As getDesignMapAccessEntryCompletedEventHandler
        
        Public Event getDesignMapByIDCompleted As getDesignMapByIDCompletedEventHandler
        
        Public Event getDesignMapLinksCompleted As getDesignMapLinksCompletedEventHandler
        
        Public Event getDesignMapNodeRevisionsCompleted As getDesignMapNodeRevisionsCompletedEventHandler
        
        Public Event getDesignMapsCompleted As getDesignMapsCompletedEventHandler
        
        Public Event getDesignMapsForNodeCompleted As getDesignMapsForNodeCompletedEventHandler
        
        Public Event getDesignViewsForNodeCompleted As getDesignViewsForNodeCompletedEventHandler
        
        Public Event getDocsEditInfoCompleted As getDocsEditInfoCompletedEventHandler
        
        Public Event getDocumentCompleted As getDocumentCompletedEventHandler
        
        Public Event getKnowledgeStoreCompleted As getKnowledgeStoreCompletedEventHandler
        
        Public Event getDocumentAttributeTypesCompleted As getDocumentAttributeTypesCompletedEventHandler
        
        Public Event getDocumentDataCompleted As getDocumentDataCompletedEventHandler
        
        Public Event getDocumentHistoryCompleted As getDocumentHistoryCompletedEventHandler
        
        Public Event getDocumentsCompleted As getDocumentsCompletedEventHandler
        
        ''' <summary>
        ''' A lambda passed to RemoveHandler is a new delegate that does not equal one attached
        ''' earlier, so the removal silently does nothing. Keep the lambda in a variable and pass
        ''' that same variable to both AddHandler and RemoveHandler.
        ''' </summary>
        Public Event getGroupsCompleted As getGroupsCompletedEventHandler
        
        Public Event getHashCompleted As getHashCompletedEventHandler
        
        Public Event getKnowledgeStoresCompleted As getKnowledgeStoresCompletedEventHandler
        
        Public Event getLatestDesignMapCompleted As getLatestDesignMapCompletedEventHandler
        
        Public Event getLatestNodesCompleted As getLatestNodesCompletedEventHandler
        
        Public Event getLegacyObjectCompleted As getLegacyObjectCompletedEventHandler
        
        Public Event getLegacyObjectByNameCompleted As getLegacyObjectByNameCompletedEventHandler
        
        Public Event getLegacyObjectTypeCompleted As getLegacyObjectTypeCompletedEventHandler
        
        Public Event getLegacyObjectTypesCompleted As getLegacyObjectTypesCompletedEventHandler
        
        Public Event getLegacyObjectsForDocumentCompleted As getLegacyObjectsForDocumentCompletedEventHandler
        
        Public Event getLinkLogForNodeCompleted As getLinkLogForNodeCompletedEventHandler
        
        Public Event getLinkLogsCompleted As getLinkLogsCompletedEventHandler
        
        ''' <summary>
        ''' Each event keeps its own handler list. Attaching to getLinkTypesCompleted has no effect
        ''' on getLinkLogsCompleted or any other event, even when both are handled by the same
        ''' method.
        ''' </summary>
        Public Event getLinkTypesCompleted As getLinkTypesCompletedEventHandler
        
        Public Event getLinkedDesignMapNodesCompleted As getLinkedDesignMapNodesCompletedEventHandler
        
        Public Event getNewerNodesCompleted As getNewerNodesCompletedEventHandler
        
        Public Event getNodeInfoCompleted As getNodeInfoCompletedEventHandler
        
        Public Event getNodeStatusesCompleted As getNodeStatusesCompletedEventHandler
        
        Public Event getNodeTypesCompleted As getNodeTypesCompletedEventHandler
        
        Public Event getPathCompleted As getPathCompletedEventHandler
        
        Public Event getProjectDataCompleted As getProjectDataCompletedEventHandler
        
        Public Event getRelatedMapsCompleted As getRelatedMapsCompletedEventHandler
        
        Public Event getRuleCompleted As getRuleCompletedEventHandler
        
        Public Event getRuleFoldersCompleted As getRuleFoldersCompletedEventHandler
        
        Public Event getRuleTypeCompleted As getRuleTypeCompletedEventHandler
        
        Public Event getRulesCompleted As getRulesCompletedEventHandler
        
        Public Event getRulesInFolderCompleted As getRulesInFolderCompletedEventHandler
        
        ''' <summary>
        ''' A Handles clause naming getServerStatusCompleted works only on a field declared
        ''' WithEvents with type ZenteBex. A local variable cannot be declared WithEvents, so code
        ''' using local proxies must attach with AddHandler instead.
        ''' </summary>
        Public Event getServerStatusCompleted As getServerStatusCompletedEventHandler
        
        Public Event getUserByEmailCompleted As getUserByEmailCompletedEventHandler
        
        Public Event getUserByIDCompleted As getUserByIDCompletedEventHandler
        
        Public Event getUsersCompleted As getUsersCompletedEventHandler
        
        Public Event getViewCompleted As getViewCompletedEventHandler
        
        Public Event logLinkCompleted As logLinkCompletedEventHandler
        
        Public Event prepareKnowledgeStoreCompleted As prepareKnowledgeStoreCompletedEventHandler
        
        Public Event removeAccessEntryCompleted As removeAccessEntryCompletedEventHandler
        
        Public Event removeCPMNodeCompleted As removeCPMNodeCompletedEventHandler
        
        Public Event removeContainerCompleted As removeContainerCompletedEventHandler
        
        Public Event removeContainerTreeNodeCompleted As removeContainerTreeNodeCompletedEventHandler
        
        Public Event removeDesignMapCompleted As removeDesignMapCompletedEventHandler
        
        Public Event removeDesignMapAccessEntryCompleted As removeDesignMapAccessEntryCompletedEventHandler
        
        Public Event removeDesignMapLinkCompleted As removeDesignMapLinkCompletedEventHandler
        
        Public Event removeDesignMapNodeCompleted As removeDesignMapNodeCompletedEventHandler
        
        Public Event removeDocumentCompleted As removeDocumentCompletedEventHandler
        
        Public Event removeDocumentAttributeCompleted As removeDocumentAttributeCompletedEventHandler
        
        Public Event removeGroupCompleted As removeGroupCompletedEventHandler
        
        Public Event removeKeywordActionCompleted As removeKeywordActionCompletedEventHandler
        
        Public Event removeKnowledgeStoreCompleted As removeKnowledgeStoreCompletedEventHandler
        
        ''' <summary>
        ''' removeKnowledgeStore2Completed is a separate event from removeKnowledgeStoreCompleted.
        ''' The digit is part of its name, so handlers must be attached to the one whose completion
        ''' they expect.
        ''' </summary>
        Public Event removeKnowledgeStore2Completed As removeKnowledgeStore2CompletedEventHandler
        
        Public Event removeLinkActionCompleted As removeLinkActionCompletedEventHandler
        
        Public Event removeLinkTypeCompleted As removeLinkTypeCompletedEventHandler
        
        Public Event removeNodeFromViewCompleted As removeNodeFromViewCompletedEventHandler
        
        Public Event removeNodeStatusCompleted As removeNodeStatusCompletedEventHandler
        
        Public Event removeNodeTypeCompleted As removeNodeTypeCompletedEventHandler
        
        Public Event removeRuleCompleted As removeRuleCompletedEventHandler
        
        Public Event removeRuleAssociationCompleted As removeRuleAssociationCompletedEventHandler
        
        Public Event removeSASDataCompleted As removeSASDataCompletedEventHandler
        
        Public Event removeUserCompleted As removeUserCompletedEventHandler
        
        Public Event removeViewCompleted As removeViewCompletedEventHandler
        
        Public Event revertToLastCommitCompleted As revertToLastCommitCompletedEventHandler
        
        ''' <summary>
        ''' The handler list is stored in the instance. Handlers attached to searchCompleted on one
        ''' ZenteBex are not called when the same event is raised on another instance.
        ''' </summary>
        Public Event searchCompleted As searchCompletedEventHandler
        
        Public Event sendDocumentDataCompleted As sendDocumentDataCompletedEventHandler
        
        Public Event setActionDataCompleted As setActionDataCompletedEventHandler
        
        Public Event setAutomaticRootCompleted As setAutomaticRootCompletedEventHandler
        
        Public Event setCPMParentCompleted As setCPMParentCompletedEventHandler
        
        Public Event setContainerTreeNodeParentCompleted As setContainerTreeNodeParentCompletedEventHandler
        
        Public Event setDesignMapNameCompleted As setDesignMapNameCompletedEventHandler
        
        Public Event setNamingSchemeCompleted As setNamingSchemeCompletedEventHandler
        
        Public Event setNodeRevisionCompleted As setNodeRevisionCompletedEventHandler
        
        Public Event setNodeTypeCompleted As setNodeTypeCompletedEventHandler
        
        Public Event syncProjectDataCompleted As syncProjectDataCompletedEventHandler
        
        Public Event syncToLiveServerCompleted As syncToLiveServerCompletedEventHandler
        
        Public Event transferOwnerCompleted As transferOwnerCompletedEventHandler
        
        ''' <summary>
        ''' uncheckOutDocumentCompleted and checkOutDocumentCompleted are unrelated events to the
        ''' compiler. A handler for one is not notified when the other is raised.
        ''' </summary>
        Public Event uncheckOutDocumentCompleted As uncheckOutDocumentCompletedEventHandler
        
        Public Event updateAccessEntryCompleted As updateAccessEntryCompletedEventHandler
        
        Public Event updateDesignMapAccessEntryCompleted As updateDesignMapAccessEntryCompletedEventHandler
        
        Public Event updateDocumentCompleted As updateDocumentCompletedEventHandler
        
        Public Event updateDocumentAttributeCompleted As updateDocumentAttributeCompletedEventHandler
        
        Public Event updateFormattedDisplayTextCompleted As updateFormattedDisplayTextCompletedEventHandler
        
        Public Event updateKnowledgeStoreCompleted As updateKnowledgeStoreCompletedEventHandler
        
        Public Event updateLinkTypeCompleted As updateLinkTypeCompletedEventHandler
        
        Public Event updateParameterCompleted As updateParameterCompletedEventHandler
        
        ''' <summary>
        ''' Handles clauses and AddHandler statements bind to event names at compile time, and
        ''' Option Strict Off does not make that binding late. Renaming updateRuleCompleted, or any
        ''' event here, breaks each statement that names it until that statement is updated.
        ''' </summary>
        Public Event updateRuleCompleted As updateRuleCompletedEventHandler
        
    End Class
    
End Namespace
