Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    ''' <summary>
    ''' Holds the arguments of one request as public read-write properties with no logic of their
    ''' own. The serializer reads each property when the request is sent, so the values in place at
    ''' that moment are the ones that go out. SerializableAttribute lets runtime serializers copy
    ''' the private fields, and they copy by field name, so renaming a field breaks data saved that
    ''' way even though the XML stays the same. The SoapType namespace qualifies the type name in
    ''' SOAP-encoded XML, so changing it changes the type the other side receives.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class DownloadLiveServerDataRequest
        
        ''' <summary>
        ''' Only public properties are serialized. Private backing fields like this one never appear
        ''' in the XML and can be renamed without affecting the server.
        ''' </summary>
        Private uRLField As String
        
        ''' <summary>
        ''' No array is created by default, so reading docEditInfos before it is set gives Nothing
        ''' rather than a zero-length array; readers should check for Nothing before using Length.
        ''' </summary>
        Private docEditInfosField() As DocEditInfo
        
        ''' <summary>
        ''' Starts as False and stays False until downloadCPMs is set to True.
        ''' </summary>
        Private downloadCPMsField As Boolean
        
        ''' <summary>
        ''' Stored exactly as given; nothing in this class trims, checks or transforms the value
        ''' before it is sent.
        ''' </summary>
        Private passwordField As String
        
        ''' <summary>
        ''' Plain text with no check that it is non-empty; an empty string and Nothing are both
        ''' accepted.
        ''' </summary>
        Private projectIDField As String
        
        ''' <summary>
        ''' Goes out as an element separate from passwordField; the class does not tie the two
        ''' together, so either one can be set without the other.
        ''' </summary>
        Private userNameField As String
        
        ''' <summary>
        ''' Public property names are the element names on the wire, including their exact casing,
        ''' as in URL versus userName. Renaming a property changes the contract with the server.
        ''' </summary>
        Public Property URL() As String
            Get
                ' Returns the stored reference unchanged, which is Nothing until URL has been
                ' assigned.
                Return Me.uRLField
            End Get
            Set
                ' Accepts any string, including Nothing and the empty string; no URL format check
                ' is made here.
                Me.uRLField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The getter returns the stored array itself, so changing its elements changes this
        ''' request.
        ''' </summary>
        Public Property docEditInfos() As DocEditInfo()
            Get
                Return Me.docEditInfosField
            End Get
            Set
                ' The caller's array is stored by reference, so filling or replacing its elements
                ' after this assignment changes what this request sends. Assigning Nothing clears
                ' the list.
                Me.docEditInfosField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Boolean is never Nothing, so leaving this unset sends False rather than omitting the
        ''' element.
        ''' </summary>
        Public Property downloadCPMs() As Boolean
            Get
                Return Me.downloadCPMsField
            End Get
            Set
                Me.downloadCPMsField = value
            End Set
        End Property
        
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                ' No trimming takes place, so leading or trailing spaces are sent as part of the
                ' value.
                Me.passwordField = value
            End Set
        End Property
        
        Public Property projectID() As String
            Get
                Return Me.projectIDField
            End Get
            Set
                Me.projectIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The casing of userName (lower-case u, capital N) is part of the element name, the same
        ''' as for every other property here.
        ''' </summary>
        Public Property userName() As String
            Get
                Return Me.userNameField
            End Get
            Set
                Me.userNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes the edit state of one document and travels as an element of
    ''' DownloadLiveServerDataRequest.docEditInfos. All five members are strings, so ids and
    ''' versions cross the wire as text, and no value is parsed or checked here. Serializable and
    ''' the same SOAP namespace apply as for the request class, so renaming fields or changing the
    ''' namespace has the same effects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class DocEditInfo
        
        ''' <summary>
        ''' Identifies the document this entry describes. Two entries with the same docID are both
        ''' kept and both sent, because the array that holds them does no de-duplication.
        ''' </summary>
        Private docIDField As String
        
        ''' <summary>
        ''' Kept as plain text; no host-name format is checked.
        ''' </summary>
        Private editHostField As String
        
        ''' <summary>
        ''' This class never compares localVersionField with serverVersionField. Any ordering
        ''' between the two is decided by code that reads them.
        ''' </summary>
        Private localVersionField As String
        
        Private serverVersionField As String
        
        Private userIDField As String
        
        Public Property docID() As String
            Get
                Return Me.docIDField
            End Get
            Set
                Me.docIDField = value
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
        
        ''' <summary>
        ''' Kept as a string, so "10" sorts before "9" in any ordinal comparison.
        ''' </summary>
        Public Property localVersion() As String
            Get
                Return Me.localVersionField
            End Get
            Set
                Me.localVersionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Accepts arbitrary text. To compare it with localVersion by number, parse both first:
        ''' "10" and "9" then become 10 and 9, and 10 is correctly the larger.
        ''' </summary>
        Public Property serverVersion() As String
            Get
                Return Me.serverVersionField
            End Get
            Set
                Me.serverVersionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each type serializes its own userID element, so changing this property leaves the userID
        ''' members of RuleLogEntry and LinkLog unchanged.
        ''' </summary>
        Public Property userID() As String
            Get
                Return Me.userIDField
            End Get
            Set
                Me.userIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Bundles the options for one attribute search into a single SOAP-encoded object. Three of its
    ''' five members are Booleans that start as False, so a new instance sends caseSensitive,
    ''' includeSubprojects and wholeWord all as False unless they are set. The expression and
    ''' knowledgeStoreID fields start as Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class DocumentAttributeSearchCriteria
        
        Private caseSensitiveField As Boolean
        
        ''' <summary>
        ''' Kept as raw text. Nothing here parses the expression; the serializer escapes characters
        ''' such as &lt; and &amp; when it writes the element, and the other side receives them
        ''' unchanged.
        ''' </summary>
        Private expressionField As String
        
        ''' <summary>
        ''' Independent of the other two flags. The three Booleans together give 2 × 2 × 2 = 8
        ''' combinations, and this class can send any of them.
        ''' </summary>
        Private includeSubprojectsField As Boolean
        
        ''' <summary>
        ''' Same element name and type as DesignView.knowledgeStoreID, but the two classes share no
        ''' code, so a change to one does not carry over to the other.
        ''' </summary>
        Private knowledgeStoreIDField As String
        
        ''' <summary>
        ''' Not linked to caseSensitiveField in code. For example, wholeWord True with caseSensitive
        ''' False is as valid here as the reverse.
        ''' </summary>
        Private wholeWordField As Boolean
        
        Public Property caseSensitive() As Boolean
            Get
                Return Me.caseSensitiveField
            End Get
            Set
                Me.caseSensitiveField = value
            End Set
        End Property
        
        Public Property expression() As String
            Get
                Return Me.expressionField
            End Get
            Set
                Me.expressionField = value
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
        
        Public Property wholeWord() As Boolean
            Get
                Return Me.wholeWordField
            End Get
            Set
                Me.wholeWordField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries one log record made of six strings and one Long timestamp. Nothing links ruleID,
    ''' argumentID and the two specification fields, so any subset can be filled, and the strings
    ''' left unset stay Nothing. This class does not define the unit or starting point of logTime.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class RuleLogEntry
        
        Private argumentIDField As String
        
        ''' <summary>
        ''' A 64-bit signed value, ranging from -9,223,372,036,854,775,808 to
        ''' 9,223,372,036,854,775,807. No unit conversion happens in this class.
        ''' </summary>
        Private logTimeField As Long
        
        ''' <summary>
        ''' Free text. Markup characters are escaped by the serializer on send, so a message
        ''' containing &lt; arrives as the same character.
        ''' </summary>
        Private messageField As String
        
        Private ruleIDField As String
        
        ''' <summary>
        ''' specificationTypeID and specificationValue are separate strings, and setting one does
        ''' not require the other.
        ''' </summary>
        Private specificationTypeIDField As String
        
        Private specificationValueField As String
        
        Private userIDField As String
        
        Public Property argumentID() As String
            Get
                Return Me.argumentIDField
            End Get
            Set
                ' Stored without any check that the id refers to an existing argument.
                Me.argumentIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Long is never Nothing, so an unset time goes out as 0, which the server cannot tell
        ''' apart from a real 0.
        ''' </summary>
        Public Property logTime() As Long
            Get
                Return Me.logTimeField
            End Get
            Set
                Me.logTimeField = value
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
        
        Public Property ruleID() As String
            Get
                Return Me.ruleIDField
            End Get
            Set
                Me.ruleIDField = value
            End Set
        End Property
        
        Public Property specificationTypeID() As String
            Get
                Return Me.specificationTypeIDField
            End Get
            Set
                Me.specificationTypeIDField = value
            End Set
        End Property
        
        Public Property specificationValue() As String
            Get
                Return Me.specificationValueField
            End Get
            Set
                Me.specificationValueField = value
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
    
    ''' <summary>
    ''' Returns one block of document content along with its metadata: raw bytes in data, the
    ''' Document they belong to, a stream id, a size limit, a state code and a success flag. When a
    ''' reply omits an element, the matching property keeps its default. That is Nothing for
    ''' contentStreamID, data and document, and 0 for maxChunkSize and state.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class DocumentDataResponse
        
        ''' <summary>
        ''' A text id with no format rule in this class; Nothing when the reply leaves it out.
        ''' </summary>
        Private contentStreamIDField As String
        
        ''' <summary>
        ''' Nothing until it is filled. An empty array and Nothing are different values, so callers
        ''' should check for both before reading Length.
        ''' </summary>
        Private dataField() As Byte
        
        ''' <summary>
        ''' A reference to a Document object. If the reply leaves it Nothing, reading properties
        ''' through it throws NullReferenceException.
        ''' </summary>
        Private documentField As Document
        
        ''' <summary>
        ''' Held as a Long, so it can state sizes above 2,147,483,647, the Integer maximum. Nothing
        ''' here compares it with the length of data.
        ''' </summary>
        Private maxChunkSizeField As Long
        
        ''' <summary>
        ''' A 32-bit Integer, unlike the 64-bit Long beside it. A value that only fits in a Long
        ''' could not be held here.
        ''' </summary>
        Private stateField As Integer
        
        Private successfulField As Boolean
        
        Public Property contentStreamID() As String
            Get
                Return Me.contentStreamIDField
            End Get
            Set
                Me.contentStreamIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Sent as base64 text in the SOAP body, so the size grows by a third. For example, a
        ''' 3,000-byte block travels as 4,000 characters.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")>  _
        Public Property data() As Byte()
            Get
                ' Returns the stored array itself, so writing into it changes the bytes this
                ' response holds.
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
        
        Public Property document() As Document
            Get
                ' Returns the same object on each read; no copy is made.
                Return Me.documentField
            End Get
            Set
                Me.documentField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Long, so an unset value reads 0.
        ''' </summary>
        Public Property maxChunkSize() As Long
            Get
                Return Me.maxChunkSizeField
            End Get
            Set
                Me.maxChunkSizeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' An integer code whose values are set by the server. Nothing in this class restricts its
        ''' range.
        ''' </summary>
        Public Property state() As Integer
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A response without this element leaves the value at its default of False, the same as an
        ''' explicit failure.
        ''' </summary>
        Public Property successful() As Boolean
            Get
                Return Me.successfulField
            End Get
            Set
                Me.successfulField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes one revision of a node with fourteen members. Its text comes in both string and
    ''' byte-array form, it has two Long numbers, string references to a linked object, and arrays
    ''' of EventAnswer and Parameter objects. The two byte arrays are sent base64-encoded and the
    ''' two object arrays as SOAP-encoded arrays. Every field holds its type's default until it is
    ''' set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class NodeRevision
        
        Private idField As String
        
        ''' <summary>
        ''' A Long with no unit or starting point defined here; 0 when unset.
        ''' </summary>
        Private changeTimeField As Long
        
        ''' <summary>
        ''' Carries only the id text of the user who made the change, not a User object. Nothing
        ''' checks that a matching user exists.
        ''' </summary>
        Private changeUserIDField As String
        
        ''' <summary>
        ''' Kept as an opaque string; nothing in this class evaluates or parses it.
        ''' </summary>
        Private conditionField As String
        
        ''' <summary>
        ''' This class does not record which character encoding the bytes use, so the code that
        ''' writes them and the code that reads them must agree. For example, 10 bytes round up to
        ''' four 3-byte groups, and each group becomes 4 characters, so they travel as 16 base64
        ''' characters.
        ''' </summary>
        Private displayTextField() As Byte
        
        Private eventAnswersField() As EventAnswer
        
        ''' <summary>
        ''' Independent of displayTextField; setting one never fills or clears the other.
        ''' </summary>
        Private formattedDisplayTextField() As Byte
        
        ''' <summary>
        ''' A revision held as a string, while nodeRevisionField is a Long. The two cannot be
        ''' compared without first converting one of them.
        ''' </summary>
        Private linkedObjectDocRevisionField As String
        
        ''' <summary>
        ''' Refers to another object only by id text; no lookup or existence check happens here.
        ''' </summary>
        Private linkedObjectIDField As String
        
        ''' <summary>
        ''' Separate from idField. Nothing requires the two ids to differ or to match.
        ''' </summary>
        Private nodeIDField As String
        
        Private nodeRevisionField As Long
        
        ''' <summary>
        ''' Nothing until it is set. Any Parameter entries are sent in array order.
        ''' </summary>
        Private parametersField() As Parameter
        
        ''' <summary>
        ''' A string, unlike displayText, which is bytes. Setting shortText does not change either
        ''' byte array.
        ''' </summary>
        Private shortTextField As String
        
        ''' <summary>
        ''' A single status string. Nothing checks it against NodeType.allowedStatus or any list of
        ''' known statuses.
        ''' </summary>
        Private statusField As String
        
        ''' <summary>
        ''' The wire name is the upper-case ID, taken from the property name. The lower-case field
        ''' name does not appear in the XML.
        ''' </summary>
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property changeTime() As Long
            Get
                Return Me.changeTimeField
            End Get
            Set
                ' Takes any Long, including negative values; no range check is made.
                Me.changeTimeField = value
            End Set
        End Property
        
        Public Property changeUserID() As String
            Get
                Return Me.changeUserIDField
            End Get
            Set
                Me.changeUserIDField = value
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
        
        ''' <summary>
        ''' Sent as base64 text, like every byte array marked this way. The text grows by four
        ''' characters for every three bytes.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")>  _
        Public Property displayText() As Byte()
            Get
                Return Me.displayTextField
            End Get
            Set
                Me.displayTextField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The stored array is returned directly, so editing its elements changes this revision.
        ''' </summary>
        Public Property eventAnswers() As EventAnswer()
            Get
                Return Me.eventAnswersField
            End Get
            Set
                Me.eventAnswersField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Base64 on the wire, the same as displayText. It is a separate byte array, so both may be
        ''' sent in one revision.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")>  _
        Public Property formattedDisplayText() As Byte()
            Get
                Return Me.formattedDisplayTextField
            End Get
            Set
                Me.formattedDisplayTextField = value
            End Set
        End Property
        
        Public Property linkedObjectDocRevision() As String
            Get
                Return Me.linkedObjectDocRevisionField
            End Get
            Set
                Me.linkedObjectDocRevisionField = value
            End Set
        End Property
        
        Public Property linkedObjectID() As String
            Get
                Return Me.linkedObjectIDField
            End Get
            Set
                Me.linkedObjectIDField = value
            End Set
        End Property
        
        Public Property nodeID() As String
            Get
                Return Me.nodeIDField
            End Get
            Set
                Me.nodeIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Long, so an unset revision sends 0.
        ''' </summary>
        Public Property nodeRevision() As Long
            Get
                Return Me.nodeRevisionField
            End Get
            Set
                ' Accepts any Long with no check that it is greater than an earlier revision.
                Me.nodeRevisionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Returned by reference, like eventAnswers.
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
    
    ''' <summary>
    ''' Names one view by ID and name and records, as a string, which knowledge store it belongs to.
    ''' Nothing checks that knowledgeStoreID refers to an existing KnowledgeStore.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class DesignView
        
        ''' <summary>
        ''' The wire name comes from the property ID, not from this field, the same as in
        ''' NodeRevision.
        ''' </summary>
        Private idField As String
        
        Private knowledgeStoreIDField As String
        
        Private nameField As String
        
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
    End Class
    
    ''' <summary>
    ''' Carries a user's ID, email address, name and list of groups. The groups are a string array,
    ''' so membership is by group name text, and duplicate or Nothing entries are kept as given.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class User
        
        Private idField As String
        
        ''' <summary>
        ''' Stored without any address format check; an empty string is accepted.
        ''' </summary>
        Private emailField As String
        
        Private groupsField() As String
        
        Private nameField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The getter returns the stored array, so callers that sort or edit it change this user.
        ''' </summary>
        Public Property groups() As String()
            Get
                Return Me.groupsField
            End Get
            Set
                ' The assigned array is kept by reference, so later edits to the caller's array
                ' change this user's groups.
                Me.groupsField = value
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
    
    ''' <summary>
    ''' Holds a rule's identity, description and script as six strings. A link between a parent and
    ''' child rule exists only as matching text between parentID and another rule's ID, and nothing
    ''' here checks that such a rule exists.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class Rule
        
        Private idField As String
        
        Private descriptionField As String
        
        Private nameField As String
        
        Private parentIDField As String
        
        ''' <summary>
        ''' The script is carried as an opaque string; this class neither compiles nor runs it.
        ''' </summary>
        Private scriptField As String
        
        ''' <summary>
        ''' Type id as text, with no list of allowed values here.
        ''' </summary>
        Private typeIDField As String
        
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
        
        Public Property parentID() As String
            Get
                Return Me.parentIDField
            End Get
            Set
                Me.parentIDField = value
            End Set
        End Property
        
        Public Property script() As String
            Get
                Return Me.scriptField
            End Get
            Set
                Me.scriptField = value
            End Set
        End Property
        
        Public Property typeID() As String
            Get
                Return Me.typeIDField
            End Get
            Set
                Me.typeIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes a node type with three strings and two Longs. feature and shape are numeric codes
    ''' whose meaning this class does not define, and both send 0 when unset. Unlike most classes in
    ''' this namespace, no property identifies the type by an ID string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class NodeType
        
        ''' <summary>
        ''' A single string, not an array. If it names several statuses, the separator between them
        ''' is set by whatever code reads it, not here.
        ''' </summary>
        Private allowedStatusField As String
        
        ''' <summary>
        ''' A 64-bit value with no meaning assigned in this class; 0 until set.
        ''' </summary>
        Private featureField As Long
        
        Private nameField As String
        
        ''' <summary>
        ''' A name held as text; no image is loaded or checked here.
        ''' </summary>
        Private pictureNameField As String
        
        Private shapeField As Long
        
        Public Property allowedStatus() As String
            Get
                Return Me.allowedStatusField
            End Get
            Set
                Me.allowedStatusField = value
            End Set
        End Property
        
        Public Property feature() As Long
            Get
                Return Me.featureField
            End Get
            Set
                Me.featureField = value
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
        
        Public Property pictureName() As String
            Get
                Return Me.pictureNameField
            End Get
            Set
                Me.pictureNameField = value
            End Set
        End Property
        
        Public Property shape() As Long
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds one attribute of a node type and links it to that type only through the nodeTypeId
    ''' text. The value and its unit are separate strings, and flags is a Long with no bit meanings
    ''' defined here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class NodeTypeAttribute
        
        ''' <summary>
        ''' The element name is attributeId with a lower-case d, unlike the ID properties in other
        ''' classes. XML names are case-sensitive, so renaming this property to match them would
        ''' change the element name.
        ''' </summary>
        Private attributeIdField As String
        
        Private attributeNameField As String
        
        Private attributeValueField As String
        
        ''' <summary>
        ''' 0 when unset, so no bit is set by default. Any bit layout is defined by the code that
        ''' reads it.
        ''' </summary>
        Private flagsField As Long
        
        ''' <summary>
        ''' Uses the same lower-case d spelling as attributeId; it is matched against a node type by
        ''' text only.
        ''' </summary>
        Private nodeTypeIdField As String
        
        ''' <summary>
        ''' Free text kept apart from attributeValueField, so a value such as "5" and a unit such as
        ''' "mm" are sent as two elements.
        ''' </summary>
        Private unitField As String
        
        Public Property attributeId() As String
            Get
                Return Me.attributeIdField
            End Get
            Set
                Me.attributeIdField = value
            End Set
        End Property
        
        Public Property attributeName() As String
            Get
                Return Me.attributeNameField
            End Get
            Set
                Me.attributeNameField = value
            End Set
        End Property
        
        Public Property attributeValue() As String
            Get
                Return Me.attributeValueField
            End Get
            Set
                Me.attributeValueField = value
            End Set
        End Property
        
        Public Property flags() As Long
            Get
                Return Me.flagsField
            End Get
            Set
                Me.flagsField = value
            End Set
        End Property
        
        Public Property nodeTypeId() As String
            Get
                Return Me.nodeTypeIdField
            End Get
            Set
                Me.nodeTypeIdField = value
            End Set
        End Property
        
        Public Property unit() As String
            Get
                Return Me.unitField
            End Get
            Set
                Me.unitField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs a status name with a picture name as two strings; there is no other state.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class NodeStatus
        
        Private nameField As String
        
        Private pictureNameField As String
        
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        Public Property pictureName() As String
            Get
                Return Me.pictureNameField
            End Get
            Set
                Me.pictureNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Records one change to a link between two nodes. It holds the from and to node ids with Long
    ''' revisions, the link type, the user, the time, an add flag and attached EventAnswer entries.
    ''' Nothing checks that fromNodeID differs from toNodeID, so a record linking a node to itself
    ''' can be built.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class LinkLog
        
        Private idField As String
        
        ''' <summary>
        ''' A Long with no unit or starting point defined here; 0 when unset.
        ''' </summary>
        Private actionTimeField As Long
        
        ''' <summary>
        ''' The same EventAnswer array type as NodeRevision.eventAnswers. An array assigned to both
        ''' is shared, so editing it through one shows through the other.
        ''' </summary>
        Private eventAnswersField() As EventAnswer
        
        Private fromNodeIDField As String
        
        Private fromNodeRevisionField As Long
        
        Private isAddField As Boolean
        
        ''' <summary>
        ''' Carried as text, as in LinkAction. The two classes do not check each other's values.
        ''' </summary>
        Private linkTypeIDField As String
        
        Private toNodeIDField As String
        
        Private toNodeRevisionField As Long
        
        Private userIDField As String
        
        Public Property ID() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        Public Property actionTime() As Long
            Get
                Return Me.actionTimeField
            End Get
            Set
                Me.actionTimeField = value
            End Set
        End Property
        
        Public Property eventAnswers() As EventAnswer()
            Get
                Return Me.eventAnswersField
            End Get
            Set
                ' Stores the caller's array by reference; assigning Nothing clears the answers.
                Me.eventAnswersField = value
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
        
        ''' <summary>
        ''' A Long, so an unset revision sends 0.
        ''' </summary>
        Public Property fromNodeRevision() As Long
            Get
                Return Me.fromNodeRevisionField
            End Get
            Set
                Me.fromNodeRevisionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' False unless set. An entry with no isAdd element therefore reads as a removal.
        ''' </summary>
        Public Property isAdd() As Boolean
            Get
                Return Me.isAddField
            End Get
            Set
                Me.isAddField = value
            End Set
        End Property
        
        Public Property linkTypeID() As String
            Get
                Return Me.linkTypeIDField
            End Get
            Set
                Me.linkTypeIDField = value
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
        
        ''' <summary>
        ''' A Long, so an unset revision sends 0.
        ''' </summary>
        Public Property toNodeRevision() As Long
            Get
                Return Me.toNodeRevisionField
            End Get
            Set
                Me.toNodeRevisionField = value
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
    
    ''' <summary>
    ''' Describes one action tied to a link type and a document, using six strings and no numeric or
    ''' array members. Every member starts as Nothing until set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class LinkAction
        
        Private actionNameField As String
        
        ''' <summary>
        ''' A class name carried as text; nothing here loads it or checks that it exists.
        ''' </summary>
        Private classNameField As String
        
        Private documentIDField As String
        
        ''' <summary>
        ''' Free text with no fixed list of event types in this class.
        ''' </summary>
        Private eventTypeField As String
        
        Private linkTypeIDField As String
        
        ''' <summary>
        ''' Plain string, independent of classNameField and eventTypeField.
        ''' </summary>
        Private originalTypeField As String
        
        Public Property actionName() As String
            Get
                Return Me.actionNameField
            End Get
            Set
                Me.actionNameField = value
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
        
        Public Property eventType() As String
            Get
                Return Me.eventTypeField
            End Get
            Set
                Me.eventTypeField = value
            End Set
        End Property
        
        Public Property linkTypeID() As String
            Get
                Return Me.linkTypeIDField
            End Get
            Set
                Me.linkTypeIDField = value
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
    End Class
    
    ''' <summary>
    ''' Describes one knowledge store: its id, two names, its creator and time of creation, and a
    ''' parent id. A link to the parent exists only as matching text between parentID and another
    ''' store's ID.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class KnowledgeStore
        
        Private idField As String
        
        ''' <summary>
        ''' A Long, so an unset creation time sends 0.
        ''' </summary>
        Private createTimeField As Long
        
        Private createUserIDField As String
        
        ''' <summary>
        ''' Separate from nameField; setting one does not change the other.
        ''' </summary>
        Private displayNameField As String
        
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
        
        Public Property displayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set
                Me.displayNameField = value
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
    
    ''' <summary>
    ''' Describes one access grant for a design map, with all four members as strings. Both
    ''' groupName and userEmail exist, and the class does not require exactly one of them, so both,
    ''' one or neither can be set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="com.evsator.server:ZenteBex")>  _
    Public Class DesignMapAccessEntry
        
        ''' <summary>
        ''' Kept as free text; no list of allowed rights is defined in this class.
        ''' </summary>
        Private accessRightField As String
        
        Private groupNameField As String
        
        Private userEmailField As String
        
        ''' <summary>
        ''' Refers to a design map only by id text; no lookup happens here.
        ''' </summary>
        Private designMapIDField As String
        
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
        
        Public Property userEmail() As String
            Get
                Return Me.userEmailField
            End Get
            Set
                Me.userEmailField = value
            End Set
        End Property
        
        Public Property designMapID() As String
            Get
                Return Me.designMapIDField
            End Get
            Set
                Me.designMapIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addAccessEntry. Result is the server's Boolean answer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addAccessEntryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the decoded return values in call order. Each call here returns a single value,
        ''' read from slot 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds these arguments. The results array is kept
        ''' as passed, not copied, so later changes to it show through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Passes the error, the cancel flag and the caller's state to AsyncCompletedEventArgs,
            ' which exposes them as Error, Cancelled and UserState. Visual Basic requires this
            ' call to be the first statement in the constructor.
            MyBase.New(exception, cancelled, userState)
            ' Read only through Result, which checks for an error or cancellation before indexing
            ' into this array.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws before results is touched. A failed call raises a
                ' TargetInvocationException that wraps Error, and a cancelled call raises an
                ' InvalidOperationException. Completed handlers should check Error and Cancelled
                ' before reading Result.
                Me.RaiseExceptionIfNecessary
                ' CType turns Nothing into False for a Boolean. A missing return value therefore
                ' reads the same as a server answer of False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addCPMNode. Result is the created CPMTreeNode, or Nothing if none
    ''' came back.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addCPMNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' If this array is empty, Result throws IndexOutOfRangeException once the error check
        ''' passes. If it is Nothing, Result throws NullReferenceException.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Takes its arguments in the same order as the addAccessEntry arguments: the results
        ''' first, then the error, the cancel flag and the caller's state token.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Each read repeats the error check and the cast; no value is cached between reads.
        ''' </summary>
        Public ReadOnly Property Result() As CPMTreeNode
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to a class returns Nothing for a Nothing entry and throws
                ' InvalidCastException for an object of any other type.
                Return CType(Me.results(0),CPMTreeNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addContainer. Result is a ContainerTreeNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addContainerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 must hold a ContainerTreeNode or Nothing for Result to succeed.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' If both an error and a cancellation are recorded, the error check fires first, so the
        ''' caller gets the TargetInvocationException.
        ''' </summary>
        Public ReadOnly Property Result() As ContainerTreeNode
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the object stored in the array each time, not a copy, so changes made
                ' through one read show through the next.
                Return CType(Me.results(0),ContainerTreeNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addContainerTreeNode. It returns the same ContainerTreeNode type as
    ''' addContainer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addContainerTreeNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Read under the same rules as the addContainer arguments, because both Result properties
        ''' cast element 0 to ContainerTreeNode.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Gives Nothing when element 0 is Nothing, so handlers should check for Nothing before
        ''' reading the node's members.
        ''' </summary>
        Public ReadOnly Property Result() As ContainerTreeNode
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ContainerTreeNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addDesignMap. Result is the DesignMap returned by the server.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDesignMapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 must be a DesignMap or Nothing; any other type makes Result throw
        ''' InvalidCastException.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Raises a stored error before any cast, so a failed call never returns a partial
        ''' DesignMap.
        ''' </summary>
        Public ReadOnly Property Result() As DesignMap
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DesignMap)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean result, read the same way as for addAccessEntry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDesignMapAccessEntryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' CType from Object uses the Visual Basic runtime conversion, so a boxed String "True"
        ''' also gives True. A boxed 0 gives False, and any other number gives True.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addDesignMapLink, with a Boolean Result read through the same error
    ''' check and CType conversion as addAccessEntry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDesignMapLinkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Nothing in slot 0 converts to False, the same as an explicit False answer.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addDesignMapNode. Its Boolean Result follows the same rules as the
    ''' other Boolean completion classes here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDesignMapNodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' A stored error or cancellation throws before this line runs, so a False reached
                ' here means the call finished.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addDocEditInfo. Result converts slot 0 to Boolean after the error
    ''' and cancellation check.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDocEditInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Reading Result from a handler that ignored Error throws instead of returning a
                ' value.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addDocument. Result is a Document.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDocumentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 must be a Document or Nothing; other types make Result throw.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Gives the Document object stored in the array, not a copy.
        ''' </summary>
        Public ReadOnly Property Result() As Document
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Document)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Returns a whole Document, the same type as addDocument, not just the attribute.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addDocumentAttributeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the same kind of value as the addDocument arguments: a Document or Nothing in slot
        ''' 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Document
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast has no type-specific checks, so a Document in slot 0 is returned as it
                ' stands.
                Return CType(Me.results(0),Document)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addGroup. Result is a Boolean, with Nothing in slot 0 read as
    ''' False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addGroupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' The same conversion applies as for addAccessEntry; a boxed 1 or the string
                ' "True" also reads as True.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion arguments for addKeywordAction. Result is a Boolean read after the error and
    ''' cancellation check.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addKeywordActionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Runs only when Error is Nothing and Cancelled is False; otherwise the line above
                ' throws.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result is the KnowledgeStore returned by the server.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addKnowledgeStoreCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Slot 0 must hold a KnowledgeStore, the class declared above, or Nothing.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As KnowledgeStore
            Get
                Me.RaiseExceptionIfNecessary
                ' Gives the KnowledgeStore object as stored. Its Long createTime reads 0 if the
                ' reply left that element out.
                Return CType(Me.results(0),KnowledgeStore)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result is a LegacyObjectType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addLegacyObjectTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Slot 0 must hold a LegacyObjectType or Nothing; any other type makes Result throw
        ''' InvalidCastException.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Repeats the error check on each read, so catching the exception once does not stop it on
        ''' the next read.
        ''' </summary>
        Public ReadOnly Property Result() As LegacyObjectType
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LegacyObjectType)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result is the LinkAction returned by the server.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class addLinkActionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Slot 0 must hold a LinkAction or Nothing for Result to succeed.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Gives Nothing when no LinkAction came back, so callers should check for Nothing before
        ''' reading its six strings.
        ''' </summary>
        Public ReadOnly Property Result() As LinkAction
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored LinkAction itself, so changing its properties changes what
                ' later reads of Result return.
                Return CType(Me.results(0),LinkAction)
            End Get
        End Property
    End Class
    
End Namespace
