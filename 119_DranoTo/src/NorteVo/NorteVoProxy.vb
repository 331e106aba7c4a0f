' Defines a SOAP client for the ZenteBex service and the data classes its messages carry. The
' client class inherits SoapHttpClientProtocol, and each of its five methods passes its own name
' and arguments to the inherited Invoke. Invoke encodes them in RPC style under the service
' namespace, posts them to the inherited Url, which must point at the service before any call, and
' decodes the reply. Functions then cast the first returned element to the expected array type.
' The other classes are property holders that the XML serializer reads and writes by their public
' property and field names, nesting into one another: a DesignMap holds nodes, links and node
' revisions, and a DesignMapNode holds parameters, event answers and a LegacyObject with its
' Document.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The empty first argument sends an empty SOAPAction header. RPC style wraps the call in
        ''' one element named after the operation, in RequestNamespace, with one encoded child per
        ''' argument; the reply wrapper is expected in ResponseNamespace. Both namespace strings
        ''' must match what the service declares exactly, or the request is not matched and the
        ''' reply is not read.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Sub removeLinkTypeAttributes(ByVal arrayOfLinkTypeAttribute_1() As LinkTypeAttribute)
            ' Invoke finds this method's metadata by the string it is given, so the string must
            ' equal the method name exactly. Arguments go in the same order as the parameters. The
            ' reply carries no value here and is discarded, but a SOAP fault still surfaces as a
            ' SoapException, and transport failures surface as web exceptions.
            Me.Invoke("removeLinkTypeAttributes", New Object() {arrayOfLinkTypeAttribute_1})
        End Sub
        
        ''' <summary>
        ''' The SoapElementAttribute on the return type tells the reader to take the return value
        ''' from the reply child named result, not from the default return element name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateLinkTypeAttributes(ByVal arrayOfLinkTypeAttribute_1() As LinkTypeAttribute) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkTypeAttribute()
            ' Invoke returns the decoded reply parts as an object array; the return value sits at
            ' index 0, and this operation has no ByRef parameters that would follow it.
            Dim results() As Object = Me.Invoke("updateLinkTypeAttributes", New Object() {arrayOfLinkTypeAttribute_1})
            ' CType of Nothing yields Nothing, so a nil or absent result reaches the caller as
            ' Nothing rather than as an empty array; callers must check before iterating. A value
            ' of any other runtime type raises InvalidCastException here.
            Return CType(results(0),LinkTypeAttribute())
        End Function
        
        ''' <summary>
        ''' Same RPC binding and namespaces as the other operations; only the operation name and the
        ''' argument type differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Sub addDefaultLinkTypes(ByVal arrayOfDefaultLinkType_1() As DefaultLinkType)
            ' No reply value is read; success is signalled only by the absence of an exception.
            Me.Invoke("addDefaultLinkTypes", New Object() {arrayOfDefaultLinkType_1})
        End Sub
        
        ''' <summary>
        ''' Takes no arguments, so the request wrapper element is empty, and the reply's result
        ''' child is read as the returned array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getDefaultLinkTypes() As <System.Xml.Serialization.SoapElementAttribute("result")> DefaultLinkType()
            ' New Object(-1) {} is a zero-length array, because an upper bound of -1 gives no
            ' elements. Invoke still receives an argument array, and it matches the method's empty
            ' parameter list.
            Dim results() As Object = Me.Invoke("getDefaultLinkTypes", New Object(-1) {})
            ' As in updateLinkTypeAttributes, a nil result comes back as Nothing, and a mismatched
            ' type throws InvalidCastException.
            Return CType(results(0),DefaultLinkType())
        End Function
        
        ''' <summary>
        ''' Mirrors addDefaultLinkTypes with the opposite operation name; the array passed in is
        ''' sent as the only argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Sub removeDefaultLinkTypes(ByVal arrayOfDefaultLinkType_1() As DefaultLinkType)
            ' A SOAP fault from the service propagates to the caller as an exception instead of
            ' being swallowed here.
            Me.Invoke("removeDefaultLinkTypes", New Object() {arrayOfDefaultLinkType_1})
        End Sub
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class AccessEntry
        
        ''' <summary>
        ''' Private backing fields are never serialized. Only the public property names that follow
        ''' become XML element names, so a property can be renamed only if the service renames its
        ''' element too.
        ''' </summary>
        Private accessRightField As String
        
        Private groupNameField As String
        
        Private userEmailField As String
        
        Private knowledgeStoreIDField As String
        
        ''' <summary>
        ''' Element names match property names case-sensitively, so this lowercase accessRight must
        ''' stay lowercase to match the wire format.
        ''' </summary>
        Public Property accessRight() As String
            Get
                Return Me.accessRightField
            End Get
            Set
                Me.accessRightField = value
            End Set
        End Property
        
        Public Property groupName() As String
            Get
                Return Me.groupNameField
            End Get
            Set
                Me.groupNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Stored and sent as a plain string; this class does not validate the format.
        ''' </summary>
        Public Property userEmail() As String
            Get
                Return Me.userEmailField
            End Get
            Set
                Me.userEmailField = value
            End Set
        End Property
        
        ''' <summary>
        ''' knowledgeStoreID also appears on DesignMap, Document, CPMTreeNode and
        ''' NodeSearchCriteria. In every case it is an unchecked string, and these classes do not
        ''' enforce any link between the objects that share it.
        ''' </summary>
        Public Property knowledgeStoreID() As String
            Get
                Return Me.knowledgeStoreIDField
            End Get
            Set
                Me.knowledgeStoreIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://java.sun.com/jax-rpc-ri/internal"),  _
     Serializable()>  _
    Partial Public Class hashtable
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class NodeSearchResults
        
        ''' <summary>
        ''' Each of the three arrays stays Nothing until it is set or filled from a reply. If a
        ''' reply omits an element, its array stays Nothing rather than becoming empty, so callers
        ''' must test for Nothing before For Each.
        ''' </summary>
        Private cpmtnSRsField() As CPMTreeNodeSR
        
        Private ctnsField() As ContainerTreeNode
        
        Private mapsField() As DesignMap
        
        ''' <summary>
        ''' Elements are CPMTreeNodeSR, so each hit carries the fields inherited from CPMTreeNode
        ''' plus its own designMaps array.
        ''' </summary>
        Public Property cpmtnSRs() As CPMTreeNodeSR()
            Get
                Return Me.cpmtnSRsField
            End Get
            Set
                Me.cpmtnSRsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' ContainerTreeNode does not derive from CPMTreeNode, so these hits cannot be merged into
        ''' cpmtnSRs without conversion.
        ''' </summary>
        Public Property ctns() As ContainerTreeNode()
            Get
                Return Me.ctnsField
            End Get
            Set
                Me.ctnsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds whole DesignMap objects, each with its own nodes, links and revisions, so a large
        ''' result set can produce a large reply.
        ''' </summary>
        Public Property maps() As DesignMap()
            Get
                Return Me.mapsField
            End Get
            Set
                Me.mapsField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class CPMTreeNodeSR
        Inherits CPMTreeNode
        
        ''' <summary>
        ''' Adds a per-node list of design maps to the ID, knowledgeStoreID, name and parentID
        ''' inherited from CPMTreeNode. The SoapInclude on CPMTreeNode lets the serializer recognise
        ''' this subtype wherever a CPMTreeNode is expected.
        ''' </summary>
        Private designMapsField() As DesignMap
        
        ''' <summary>
        ''' Nothing until set or until a reply includes it; an empty reply element and an absent one
        ''' read differently, as an empty array and as Nothing.
        ''' </summary>
        Public Property designMaps() As DesignMap()
            Get
                Return Me.designMapsField
            End Get
            Set
                Me.designMapsField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DesignMap
        
        Private idField As String
        
        ''' <summary>
        ''' The property is spelled URI and the serialized element takes that exact spelling, not
        ''' the backing field's name.
        ''' </summary>
        Private uRIField As String
        
        ''' <summary>
        ''' Kept as a string even though its name suggests a flag; no parsing or validation happens
        ''' in this class.
        ''' </summary>
        Private automaticRootField As String
        
        Private knowledgeStoreIDField As String
        
        ''' <summary>
        ''' Links refer to nodes only by fromNodeID and toNodeID strings, not by object references.
        ''' Nothing here checks that those IDs appear in nodes, so callers that add or remove nodes
        ''' must keep links consistent themselves.
        ''' </summary>
        Private linksField() As DesignMapLink
        
        Private nameField As String
        
        ''' <summary>
        ''' Pairs node IDs with revision numbers. The array is independent of nodes and is not kept
        ''' in step with it by this class.
        ''' </summary>
        Private nodeRevisionsField() As DesignMapNodeRevision
        
        Private nodesField() As DesignMapNode
        
        Private revisionSchemeField As String
        
        ''' <summary>
        ''' Public fields are serialized like properties, so this field travels in messages as an
        ''' element named type, even though it has no property wrapper.
        ''' </summary>
        Public type As String
        
        ''' <summary>
        ''' The serializer needs a public parameterless constructor to build instances from a reply.
        ''' The deserializer only sets members present in the XML, so a reply without a type element
        ''' leaves the value assigned here.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Starting at an empty string means string operations on type work on a fresh instance
            ' without a Nothing check.
            type = ""
        End Sub
        
        ''' <summary>
        ''' ID, URI and name are separate strings, and nothing in this class requires any of them to
        ''' be set or unique.
        ''' </summary>
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property URI() As String
            Get
                Return Me.uRIField
            End Get
            Set
                Me.uRIField = value
            End Set
        End Property
        
        Public Property automaticRoot() As String
            Get
                Return Me.automaticRootField
            End Get
            Set
                Me.automaticRootField = value
            End Set
        End Property
        
        Public Property knowledgeStoreID() As String
            Get
                Return Me.knowledgeStoreIDField
            End Get
            Set
                Me.knowledgeStoreIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each DesignMapLink also carries a designMapID string, which this class does not compare
        ''' with its own ID.
        ''' </summary>
        Public Property links() As DesignMapLink()
            Get
                Return Me.linksField
            End Get
            Set
                Me.linksField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property nodeRevisions() As DesignMapNodeRevision()
            Get
                Return Me.nodeRevisionsField
            End Get
            Set
                Me.nodeRevisionsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing until set; the order of elements is the order in which they were sent or
        ''' deserialized.
        ''' </summary>
        Public Property nodes() As DesignMapNode()
            Get
                Return Me.nodesField
            End Get
            Set
                Me.nodesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A free-form string; no set of allowed values is enforced here.
        ''' </summary>
        Public Property revisionScheme() As String
            Get
                Return Me.revisionSchemeField
            End Get
            Set
                Me.revisionSchemeField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DesignMapLink
        
        ''' <summary>
        ''' Refers back to the owning map by ID string only. A link copied into another map keeps
        ''' the old ID unless the caller updates it.
        ''' </summary>
        Private designMapIDField As String
        
        ''' <summary>
        ''' fromNodeID and toNodeID give the link its direction as two ID strings. Swapping them
        ''' reverses the link, and neither is checked against existing nodes.
        ''' </summary>
        Private fromNodeIDField As String
        
        ''' <summary>
        ''' Holds a full DesignMapLinkType object rather than an ID, so its flags and name are
        ''' serialized with each link that uses it.
        ''' </summary>
        Private linkTypeField As DesignMapLinkType
        
        ''' <summary>
        ''' Plain string status; the values it may take are not constrained by this class.
        ''' </summary>
        Private statusField As String
        
        Private toNodeIDField As String
        
        Public Property designMapID() As String
            Get
                Return Me.designMapIDField
            End Get
            Set
                Me.designMapIDField = value
            End Set
        End Property
        
        Public Property fromNodeID() As String
            Get
                Return Me.fromNodeIDField
            End Get
            Set
                Me.fromNodeIDField = value
            End Set
        End Property
        
        Public Property linkType() As DesignMapLinkType
            Get
                Return Me.linkTypeField
            End Get
            Set
                Me.linkTypeField = value
            End Set
        End Property
        
        Public Property status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        Public Property toNodeID() As String
            Get
                Return Me.toNodeIDField
            End Get
            Set
                Me.toNodeIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DesignMapLinkType
        
        Private idField As String
        
        ''' <summary>
        ''' All three Boolean fields default to False, and a reply that omits one also reads False,
        ''' so an omitted flag cannot be told apart from an explicit False.
        ''' </summary>
        Private affectAsDirectionField As Boolean
        
        Private criticalPathField As Boolean
        
        ''' <summary>
        ''' The type's name and ID are independent strings; identity comparisons should use
        ''' whichever one the calling code treats as the key.
        ''' </summary>
        Private nameField As String
        
        Private transferParameterField As Boolean
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property affectAsDirection() As Boolean
            Get
                Return Me.affectAsDirectionField
            End Get
            Set
                Me.affectAsDirectionField = value
            End Set
        End Property
        
        Public Property criticalPath() As Boolean
            Get
                Return Me.criticalPathField
            End Get
            Set
                Me.criticalPathField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property transferParameter() As Boolean
            Get
                Return Me.transferParameterField
            End Get
            Set
                Me.transferParameterField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DesignMapNodeRevision
        
        ''' <summary>
        ''' Pairs one node ID with one revision number; several entries for the same nodeID are not
        ''' prevented here.
        ''' </summary>
        Private nodeIDField As String
        
        ''' <summary>
        ''' Long is 64-bit, and an absent value deserializes as 0.
        ''' </summary>
        Private nodeRevisionField As Long
        
        ''' <summary>
        ''' A public field, so it is serialized as an UpToDate element alongside the two properties.
        ''' </summary>
        Public UpToDate As Boolean
        
        ''' <summary>
        ''' Runs for every new instance, including those the deserializer builds from a reply.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Because of this default, a reply lacking an UpToDate element yields True, and code
            ' that wants a stale entry must set False explicitly.
            UpToDate = true
        End Sub
        
        Public Property nodeID() As String
            Get
                Return Me.nodeIDField
            End Get
            Set
                Me.nodeIDField = value
            End Set
        End Property
        
        Public Property nodeRevision() As Long
            Get
                Return Me.nodeRevisionField
            End Get
            Set
                Me.nodeRevisionField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DesignMapNode
        
        Private idField As String
        
        ''' <summary>
        ''' This singular condition string is separate from the public conditions array below;
        ''' neither is updated when the other changes.
        ''' </summary>
        Private conditionField As String
        
        ''' <summary>
        ''' createTime and insertTime are Long values that default to 0 when absent. Their units are
        ''' not defined in this class.
        ''' </summary>
        Private createTimeField As Long
        
        Private createUserIDField As String
        
        ''' <summary>
        ''' currentRevision and latestRevision are independent Long values, and this class does not
        ''' require current to be less than or equal to latest.
        ''' </summary>
        Private currentRevisionField As Long
        
        Private displayTextField As String
        
        ''' <summary>
        ''' Each EventAnswer names its own designNodeID and revision, which are not checked against
        ''' this node's ID or revisions.
        ''' </summary>
        Private eventAnswersField() As EventAnswer
        
        Private formattedDisplayTextField As String
        
        Private insertTimeField As Long
        
        Private latestRevisionField As Long
        
        ''' <summary>
        ''' Nothing unless set; the nested LegacyObject brings its own Document and
        ''' LegacyObjectType, so one node can pull a deep object graph into a message.
        ''' </summary>
        Private legacyObjectField As LegacyObject
        
        ''' <summary>
        ''' Held as a string, unlike the Long revision counters above, so comparisons with them need
        ''' an explicit conversion.
        ''' </summary>
        Private legacyObjectDocRevisionField As String
        
        Private nodeTypeField As String
        
        Private ownerIDField As String
        
        Private parametersField() As Parameter
        
        Private shortTextField As String
        
        Private statusField As String
        
        ''' <summary>
        ''' A public field, so it is serialized as a conditions element. Its Condition elements have
        ''' public fields only and no SoapType namespace of their own.
        ''' </summary>
        Public conditions() As Condition
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property condition() As String
            Get
                Return Me.conditionField
            End Get
            Set
                Me.conditionField = value
            End Set
        End Property
        
        Public Property createTime() As Long
            Get
                Return Me.createTimeField
            End Get
            Set
                Me.createTimeField = value
            End Set
        End Property
        
        Public Property createUserID() As String
            Get
                Return Me.createUserIDField
            End Get
            Set
                Me.createUserIDField = value
            End Set
        End Property
        
        Public Property currentRevision() As Long
            Get
                Return Me.currentRevisionField
            End Get
            Set
                Me.currentRevisionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' DataType string makes the serializer declare the value as xsd:string in the encoded XML;
        ''' formattedDisplayText below uses the same setting.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="string")>  _
        Public Property displayText() As String
            Get
                Return Me.displayTextField
            End Get
            Set
                Me.displayTextField = value
            End Set
        End Property
        
        Public Property eventAnswers() As EventAnswer()
            Get
                Return Me.eventAnswersField
            End Get
            Set
                Me.eventAnswersField = value
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(DataType:="string")>  _
        Public Property formattedDisplayText() As String
            Get
                Return Me.formattedDisplayTextField
            End Get
            Set
                Me.formattedDisplayTextField = value
            End Set
        End Property
        
        Public Property insertTime() As Long
            Get
                Return Me.insertTimeField
            End Get
            Set
                Me.insertTimeField = value
            End Set
        End Property
        
        Public Property latestRevision() As Long
            Get
                Return Me.latestRevisionField
            End Get
            Set
                Me.latestRevisionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Setting this replaces the whole object reference, and the previous LegacyObject is not
        ''' touched.
        ''' </summary>
        Public Property legacyObject() As LegacyObject
            Get
                Return Me.legacyObjectField
            End Get
            Set
                Me.legacyObjectField = value
            End Set
        End Property
        
        Public Property legacyObjectDocRevision() As String
            Get
                Return Me.legacyObjectDocRevisionField
            End Get
            Set
                Me.legacyObjectDocRevisionField = value
            End Set
        End Property
        
        Public Property nodeType() As String
            Get
                Return Me.nodeTypeField
            End Get
            Set
                Me.nodeTypeField = value
            End Set
        End Property
        
        Public Property ownerID() As String
            Get
                Return Me.ownerIDField
            End Get
            Set
                Me.ownerIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing until set; each Parameter holds its own ID, direction, unit and value as
        ''' strings.
        ''' </summary>
        Public Property parameters() As Parameter()
            Get
                Return Me.parametersField
            End Get
            Set
                Me.parametersField = value
            End Set
        End Property
        
        Public Property shortText() As String
            Get
                Return Me.shortTextField
            End Get
            Set
                Me.shortTextField = value
            End Set
        End Property
        
        Public Property status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class EventAnswer
        
        Private answerField As String
        
        ''' <summary>
        ''' designNodeID and designNodeRevision together identify a node at one revision; an answer
        ''' for a later revision needs a new pair.
        ''' </summary>
        Private designNodeIDField As String
        
        ''' <summary>
        ''' An absent revision deserializes as 0.
        ''' </summary>
        Private designNodeRevisionField As Long
        
        ''' <summary>
        ''' A plain string ID, not a LegacyObjectType object, so resolving it is the caller's job.
        ''' </summary>
        Private legacyObjectTypeIDField As String
        
        Public Property answer() As String
            Get
                Return Me.answerField
            End Get
            Set
                Me.answerField = value
            End Set
        End Property
        
        Public Property designNodeID() As String
            Get
                Return Me.designNodeIDField
            End Get
            Set
                Me.designNodeIDField = value
            End Set
        End Property
        
        Public Property designNodeRevision() As Long
            Get
                Return Me.designNodeRevisionField
            End Get
            Set
                Me.designNodeRevisionField = value
            End Set
        End Property
        
        Public Property legacyObjectTypeID() As String
            Get
                Return Me.legacyObjectTypeIDField
            End Get
            Set
                Me.legacyObjectTypeIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class LegacyObject
        
        Private idField As String
        
        ''' <summary>
        ''' Embeds a full Document, so serializing a LegacyObject also serializes all of that
        ''' document's attributes.
        ''' </summary>
        Private documentField As Document
        
        ''' <summary>
        ''' Embeds the LegacyObjectType object itself, whereas EventAnswer refers to the type only
        ''' by ID string.
        ''' </summary>
        Private legacyObjectTypeField As LegacyObjectType
        
        Private referenceField As String
        
        ''' <summary>
        ''' Public field with no initializer, so it stays Nothing until set; it is serialized as
        ''' LinkStatus like any public member.
        ''' </summary>
        Public LinkStatus As String
        
        ''' <summary>
        ''' Keeps a public parameterless constructor, which the serializer needs to build instances;
        ''' adding only a parameterized one would stop replies from deserializing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property document() As Document
            Get
                Return Me.documentField
            End Get
            Set
                Me.documentField = value
            End Set
        End Property
        
        Public Property legacyObjectType() As LegacyObjectType
            Get
                Return Me.legacyObjectTypeField
            End Get
            Set
                Me.legacyObjectTypeField = value
            End Set
        End Property
        
        Public Property reference() As String
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class Document
        
        Private idField As String
        
        ''' <summary>
        ''' Nothing until set; each DocumentAttribute is a typeID and value string pair.
        ''' </summary>
        Private attributesField() As DocumentAttribute
        
        Private commentField As String
        
        ''' <summary>
        ''' createTime and lastUpdateTime are Long values that default to 0 when absent; their units
        ''' are not defined here.
        ''' </summary>
        Private createTimeField As Long
        
        Private displayNameField As String
        
        Private documentTypeField As String
        
        Private editHostField As String
        
        Private knowledgeStoreIDField As String
        
        Private lastUpdateTimeField As Long
        
        ''' <summary>
        ''' localVersion and serverVersion are independent strings; nothing here compares them or
        ''' keeps them in step.
        ''' </summary>
        Private localVersionField As String
        
        Private nameField As String
        
        Private namingSchemeField As String
        
        ''' <summary>
        ''' originalPath and path are separate strings, and changing one does not update the other.
        ''' </summary>
        Private originalPathField As String
        
        ''' <summary>
        ''' Defaults to False, and a reply that omits it also reads False.
        ''' </summary>
        Private outForEditField As Boolean
        
        ''' <summary>
        ''' ownerID and userID are separate strings with no relation enforced by this class.
        ''' </summary>
        Private ownerIDField As String
        
        Private pathField As String
        
        Private serverVersionField As String
        
        Private userIDField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property attributes() As DocumentAttribute()
            Get
                Return Me.attributesField
            End Get
            Set
                Me.attributesField = value
            End Set
        End Property
        
        Public Property comment() As String
            Get
                Return Me.commentField
            End Get
            Set
                Me.commentField = value
            End Set
        End Property
        
        Public Property createTime() As Long
            Get
                Return Me.createTimeField
            End Get
            Set
                Me.createTimeField = value
            End Set
        End Property
        
        Public Property displayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set
                Me.displayNameField = value
            End Set
        End Property
        
        Public Property documentType() As String
            Get
                Return Me.documentTypeField
            End Get
            Set
                Me.documentTypeField = value
            End Set
        End Property
        
        Public Property editHost() As String
            Get
                Return Me.editHostField
            End Get
            Set
                Me.editHostField = value
            End Set
        End Property
        
        Public Property knowledgeStoreID() As String
            Get
                Return Me.knowledgeStoreIDField
            End Get
            Set
                Me.knowledgeStoreIDField = value
            End Set
        End Property
        
        Public Property lastUpdateTime() As Long
            Get
                Return Me.lastUpdateTimeField
            End Get
            Set
                Me.lastUpdateTimeField = value
            End Set
        End Property
        
        Public Property localVersion() As String
            Get
                Return Me.localVersionField
            End Get
            Set
                Me.localVersionField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property namingScheme() As String
            Get
                Return Me.namingSchemeField
            End Get
            Set
                Me.namingSchemeField = value
            End Set
        End Property
        
        Public Property originalPath() As String
            Get
                Return Me.originalPathField
            End Get
            Set
                Me.originalPathField = value
            End Set
        End Property
        
        Public Property outForEdit() As Boolean
            Get
                Return Me.outForEditField
            End Get
            Set
                Me.outForEditField = value
            End Set
        End Property
        
        Public Property ownerID() As String
            Get
                Return Me.ownerIDField
            End Get
            Set
                Me.ownerIDField = value
            End Set
        End Property
        
        Public Property path() As String
            Get
                Return Me.pathField
            End Get
            Set
                Me.pathField = value
            End Set
        End Property
        
        Public Property serverVersion() As String
            Get
                Return Me.serverVersionField
            End Get
            Set
                Me.serverVersionField = value
            End Set
        End Property
        
        Public Property userID() As String
            Get
                Return Me.userIDField
            End Get
            Set
                Me.userIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DocumentAttribute
        
        ''' <summary>
        ''' A pair of strings used both by Document.attributes and by
        ''' DocumentRevision.documentAttributes.
        ''' </summary>
        Private typeIDField As String
        
        Private valueField As String
        
        Public Property typeID() As String
            Get
                Return Me.typeIDField
            End Get
            Set
                Me.typeIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The property is named value, so inside the setter the bare name value refers to the
        ''' setter's implicit parameter, which shadows the property. The assignment therefore stores
        ''' the incoming value and does not call the property recursively.
        ''' </summary>
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class LegacyObjectType
        
        Private idField As String
        
        ''' <summary>
        ''' className, originalType and setupData are carried as opaque strings; this class does not
        ''' parse them.
        ''' </summary>
        Private classNameField As String
        
        ''' <summary>
        ''' Refers to a document only by ID string, unlike LegacyObject, which embeds the Document
        ''' itself.
        ''' </summary>
        Private documentIDField As String
        
        Private nameField As String
        
        Private originalTypeField As String
        
        Private setupDataField As String
        
        ''' <summary>
        ''' A public field serialized as type. Unlike DesignMap.type, it has no initial value here,
        ''' so it starts as Nothing.
        ''' </summary>
        Public type As String
        
        ''' <summary>
        ''' Provides the public parameterless constructor the serializer needs and sets no defaults.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property className() As String
            Get
                Return Me.classNameField
            End Get
            Set
                Me.classNameField = value
            End Set
        End Property
        
        Public Property documentID() As String
            Get
                Return Me.documentIDField
            End Get
            Set
                Me.documentIDField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property originalType() As String
            Get
                Return Me.originalTypeField
            End Get
            Set
                Me.originalTypeField = value
            End Set
        End Property
        
        Public Property setupData() As String
            Get
                Return Me.setupDataField
            End Get
            Set
                Me.setupDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A plain class with public fields only and none of the serialization attributes the other
    ''' classes carry; DesignMapNode.conditions holds arrays of it.
    ''' </summary>
    Public Class Condition
        Public id As String
        ''' <summary>
        ''' type and rgb are Integer fields that default to 0; their encoding is not defined here.
        ''' </summary>
        Public type As Integer
        Public name As String
        Public rgb As Integer
        ''' <summary>
        ''' One declaration creates two String fields, paramId and condition, both starting as
        ''' Nothing.
        ''' </summary>
        Public paramId, condition As String
        ''' <summary>
        ''' Calls the Object constructor and sets no defaults, so every field starts at its type's
        ''' default.
        ''' </summary>
        Public Sub New()
            MyBase.new
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class Parameter
        
        Private idField As String
        
        ''' <summary>
        ''' defaultIdRef and reference are strings; nothing here resolves them to other objects.
        ''' </summary>
        Private defaultIdRefField As String
        
        ''' <summary>
        ''' A free-form string rather than an enumeration, so any text is accepted and sent
        ''' unchanged.
        ''' </summary>
        Private directionField As String
        
        Private nameField As String
        
        Private referenceField As String
        
        Private unitField As String
        
        Private valueField As String
        
        ''' <summary>
        ''' Supplies the public parameterless constructor the serializer needs and sets no defaults.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property defaultIdRef() As String
            Get
                Return Me.defaultIdRefField
            End Get
            Set
                Me.defaultIdRefField = value
            End Set
        End Property
        
        Public Property direction() As String
            Get
                Return Me.directionField
            End Get
            Set
                Me.directionField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property reference() As String
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' unit and value are both strings, so numeric values travel as text and must be parsed by
        ''' the caller.
        ''' </summary>
        Public Property unit() As String
            Get
                Return Me.unitField
            End Get
            Set
                Me.unitField = value
            End Set
        End Property
        
        ''' <summary>
        ''' As in DocumentAttribute, the setter's implicit value parameter shadows this property, so
        ''' the assignment stores the argument without recursion.
        ''' </summary>
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(CPMTreeNodeSR)),  _
     Serializable()>  _
    Partial Public Class CPMTreeNode
        
        ''' <summary>
        ''' Base type for tree nodes. The SoapInclude attribute on this class registers
        ''' CPMTreeNodeSR, so the serializer can write and read that subtype wherever a CPMTreeNode
        ''' is declared. Removing the attribute breaks those cases.
        ''' </summary>
        Private idField As String
        
        Private knowledgeStoreIDField As String
        
        Private nameField As String
        
        ''' <summary>
        ''' The tree is expressed only through parentID strings. A caller that builds a hierarchy
        ''' must match them against ID values itself, and nothing here prevents cycles or orphans.
        ''' </summary>
        Private parentIDField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property knowledgeStoreID() As String
            Get
                Return Me.knowledgeStoreIDField
            End Get
            Set
                Me.knowledgeStoreIDField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property parentID() As String
            Get
                Return Me.parentIDField
            End Get
            Set
                Me.parentIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class ContainerTreeNode
        
        ''' <summary>
        ''' Not derived from CPMTreeNode, though it shares the ID, name and parentID shape; it adds
        ''' a designNodeID string.
        ''' </summary>
        Private idField As String
        
        ''' <summary>
        ''' Refers to a design node by ID string only; it is not checked against any DesignMapNode.
        ''' </summary>
        Private designNodeIDField As String
        
        Private nameField As String
        
        Private parentIDField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property designNodeID() As String
            Get
                Return Me.designNodeIDField
            End Get
            Set
                Me.designNodeIDField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property parentID() As String
            Get
                Return Me.parentIDField
            End Get
            Set
                Me.parentIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class NodeSearchCriteria
        
        ''' <summary>
        ''' All Boolean options default to False on a new instance, so a caller must set each one it
        ''' wants turned on before sending the criteria.
        ''' </summary>
        Private caseSensitiveField As Boolean
        
        Private includeSubprojectsField As Boolean
        
        Private knowledgeStoreIDField As String
        
        Private searchCPMsField As Boolean
        
        Private searchCTNsField As Boolean
        
        ''' <summary>
        ''' Sent as given, with no trimming or escaping in this class.
        ''' </summary>
        Private textField As String
        
        ''' <summary>
        ''' A free-form string; this class does not limit the values it may take.
        ''' </summary>
        Private whereToSearchField As String
        
        Private wholeWordField As Boolean
        
        Public Property caseSensitive() As Boolean
            Get
                Return Me.caseSensitiveField
            End Get
            Set
                Me.caseSensitiveField = value
            End Set
        End Property
        
        Public Property includeSubprojects() As Boolean
            Get
                Return Me.includeSubprojectsField
            End Get
            Set
                Me.includeSubprojectsField = value
            End Set
        End Property
        
        Public Property knowledgeStoreID() As String
            Get
                Return Me.knowledgeStoreIDField
            End Get
            Set
                Me.knowledgeStoreIDField = value
            End Set
        End Property
        
        Public Property searchCPMs() As Boolean
            Get
                Return Me.searchCPMsField
            End Get
            Set
                Me.searchCPMsField = value
            End Set
        End Property
        
        Public Property searchCTNs() As Boolean
            Get
                Return Me.searchCTNsField
            End Get
            Set
                Me.searchCTNsField = value
            End Set
        End Property
        
        Public Property text() As String
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
        
        Public Property whereToSearch() As String
            Get
                Return Me.whereToSearchField
            End Get
            Set
                Me.whereToSearchField = value
            End Set
        End Property
        
        Public Property wholeWord() As Boolean
            Get
                Return Me.wholeWordField
            End Get
            Set
                Me.wholeWordField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class OldIDNewID
        
        ''' <summary>
        ''' One mapping from an old identifier to a new one, both strings; SASSyncData keeps one
        ''' array of these for each kind of identifier.
        ''' </summary>
        Private newIDField As String
        
        Private oldIDField As String
        
        Public Property newID() As String
            Get
                Return Me.newIDField
            End Get
            Set
                Me.newIDField = value
            End Set
        End Property
        
        Public Property oldID() As String
            Get
                Return Me.oldIDField
            End Get
            Set
                Me.oldIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class SASSyncData
        
        ''' <summary>
        ''' documentIDs, ksIDs, mapIDs and nodeIDs are separate arrays of OldIDNewID pairs. Each
        ''' stays Nothing when its element is absent, so callers must check each one before looking
        ''' up IDs.
        ''' </summary>
        Private documentIDsField() As OldIDNewID
        
        Private ksIDsField() As OldIDNewID
        
        Private mapIDsField() As OldIDNewID
        
        Private messageField As String
        
        Private nodeIDsField() As OldIDNewID
        
        ''' <summary>
        ''' An Integer that defaults to 0 when absent; this class assigns no meaning to its values.
        ''' </summary>
        Private statusField As Integer
        
        ''' <summary>
        ''' A single string kept apart from the ksIDs mappings, and not checked against them.
        ''' </summary>
        Private topLevelKSIDField As String
        
        Public Property documentIDs() As OldIDNewID()
            Get
                Return Me.documentIDsField
            End Get
            Set
                Me.documentIDsField = value
            End Set
        End Property
        
        Public Property ksIDs() As OldIDNewID()
            Get
                Return Me.ksIDsField
            End Get
            Set
                Me.ksIDsField = value
            End Set
        End Property
        
        Public Property mapIDs() As OldIDNewID()
            Get
                Return Me.mapIDsField
            End Get
            Set
                Me.mapIDsField = value
            End Set
        End Property
        
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        Public Property nodeIDs() As OldIDNewID()
            Get
                Return Me.nodeIDsField
            End Get
            Set
                Me.nodeIDsField = value
            End Set
        End Property
        
        Public Property status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        Public Property topLevelKSID() As String
            Get
                Return Me.topLevelKSIDField
            End Get
            Set
                Me.topLevelKSIDField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://java.sun.com/jax-rpc-ri/internal"),  _
     Serializable()>  _
    Partial Public Class mapEntry
        
        ''' <summary>
        ''' Key and value are typed Object, so the encoded XML carries each value's runtime type. A
        ''' value must be a type the serializer can map, or serializing the entry fails.
        ''' </summary>
        Private keyField As Object
        
        Private valueField As Object
        
        Public Property key() As Object
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' In the setter, value is the implicit parameter, which shadows this property, so the
        ''' incoming Object is stored directly.
        ''' </summary>
        Public Property value() As Object
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DocumentRevision
        
        ''' <summary>
        ''' ID and revisionID are separate strings on one revision record, and documentID links it
        ''' to a Document only by string.
        ''' </summary>
        Private idField As String
        
        Private commentField As String
        
        ''' <summary>
        ''' Uses the same DocumentAttribute pair type as Document.attributes, so attributes can be
        ''' copied between the two without conversion.
        ''' </summary>
        Private documentAttributesField() As DocumentAttribute
        
        Private documentIDField As String
        
        Private editHostField As String
        
        ''' <summary>
        ''' editorID, editHost and outForEdit are independent of the matching fields on Document,
        ''' and nothing keeps them in step.
        ''' </summary>
        Private editorIDField As String
        
        Private outForEditField As Boolean
        
        Private revisionIDField As String
        
        ''' <summary>
        ''' A Long that defaults to 0 when absent; its unit is not defined here.
        ''' </summary>
        Private revisionTimeField As Long
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property comment() As String
            Get
                Return Me.commentField
            End Get
            Set
                Me.commentField = value
            End Set
        End Property
        
        Public Property documentAttributes() As DocumentAttribute()
            Get
                Return Me.documentAttributesField
            End Get
            Set
                Me.documentAttributesField = value
            End Set
        End Property
        
        Public Property documentID() As String
            Get
                Return Me.documentIDField
            End Get
            Set
                Me.documentIDField = value
            End Set
        End Property
        
        Public Property editHost() As String
            Get
                Return Me.editHostField
            End Get
            Set
                Me.editHostField = value
            End Set
        End Property
        
        Public Property editorID() As String
            Get
                Return Me.editorIDField
            End Get
            Set
                Me.editorIDField = value
            End Set
        End Property
        
        Public Property outForEdit() As Boolean
            Get
                Return Me.outForEditField
            End Get
            Set
                Me.outForEditField = value
            End Set
        End Property
        
        Public Property revisionID() As String
            Get
                Return Me.revisionIDField
            End Get
            Set
                Me.revisionIDField = value
            End Set
        End Property
        
        Public Property revisionTime() As Long
            Get
                Return Me.revisionTimeField
            End Get
            Set
                Me.revisionTimeField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class DocumentAttributeType
        
        ''' <summary>
        ''' Three independent strings; this class does not check that ID or name is unique.
        ''' </summary>
        Private idField As String
        
        Private descriptionField As String
        
        Private nameField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex"),  _
     Serializable()>  _
    Partial Public Class RuleType
        
        ''' <summary>
        ''' Only an ID and a name, both strings that stay Nothing until set or deserialized.
        ''' </summary>
        Private idField As String
        
        Private nameField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
End Namespace
