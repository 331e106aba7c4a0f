' Acts as a client proxy for a remote SOAP service that uses RPC-style messages, and turns each
' remote operation into ordinary .NET calls. Every operation is offered in three ways: a blocking
' method, a Begin/End pair built on IAsyncResult, and Async overloads that raise a Completed
' event. All of them put their arguments, in order, into an Object array and hand it to the
' SoapHttpClientProtocol base class, which serializes the request and sends it. The first element
' of the returned array is cast to the operation's result type. The Async path shares state with
' the class in two ways: one completion delegate per operation, created on first use, and the
' backing field of each Completed event.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
Partial Public Class ZenteBex
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' The base class calls this completion callback after an InvokeAsync call finishes. It runs on
    ''' the synchronization context that was captured when the call started, so handlers can update
    ''' UI-bound state without marshalling it themselves.
    ''' </summary>
    Private Sub OnbogusMethodOperationCompleted(ByVal arg As Object)
        ' bogusMethodCompletedEvent is the hidden backing field that Visual Basic creates for the
        ' bogusMethodCompleted event. It is Nothing while no handler is attached, and in that case
        ' the outcome is thrown away, including any error.
        If (Not (Me.bogusMethodCompletedEvent) Is Nothing) Then
            ' InvokeAsync passes its callback an InvokeCompletedEventArgs. Any other object would
            ' make this CType throw InvalidCastException, so only InvokeAsync should ever call
            ' this method.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are handed on as they are, so a handler must
            ' check Error and Cancelled before it uses Results.
            RaiseEvent bogusMethodCompleted(Me, New bogusMethodCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' SoapRpcMethodAttribute with an empty first argument sends an empty SOAPAction header. It
    ''' marks the call as RPC style, so the request and response wrapper elements take the given
    ''' namespaces. The return value is serialized under the element name "result".
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function checkInDocument(ByVal Document_1 As Document, ByVal boolean_2 As Boolean) As <System.Xml.Serialization.SoapElementAttribute("result")> DocumentDataResponse
        ' Invoke uses the string to find this attributed method on the class. The parameter names
        ' Document_1 and boolean_2 become the element names on the wire, and the array order must
        ' match the parameter order. The call blocks until the response arrives, and a server
        ' fault is thrown as a SoapException.
        Dim results() As Object = Me.Invoke("checkInDocument", New Object() {Document_1, boolean_2})
        ' Element 0 of the results array is the return value. A missing result comes back as
        ' Nothing, and any other type fails the CType with InvalidCastException.
        Return CType(results(0),DocumentDataResponse)
    End Function
    
    ''' <summary>
    ''' Returns as soon as the request has started. The Begin/End methods reuse the SOAP metadata of
    ''' checkInDocument, so renaming that method without changing the string here breaks this call
    ''' as well.
    ''' </summary>
    Public Function BegincheckInDocument(ByVal Document_1 As Document, ByVal boolean_2 As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("checkInDocument", New Object() {Document_1, boolean_2}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' EndcheckInDocument must be given the IAsyncResult from BegincheckInDocument. It blocks if
    ''' the call has not finished yet.
    ''' </summary>
    Public Function EndcheckInDocument(ByVal asyncResult As System.IAsyncResult) As DocumentDataResponse
        ' EndInvoke rethrows any transport error or SOAP fault from the call here, not in the
        ' callback.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DocumentDataResponse)
    End Function
    
    ''' <summary>
    ''' Passes Nothing as userState, so completion handlers cannot tell these calls apart. This
    ''' overload can still be called while another call is pending, because only a non-null state is
    ''' checked for duplicates.
    ''' </summary>
    Public Overloads Sub checkInDocumentAsync(ByVal Document_1 As Document, ByVal boolean_2 As Boolean)
        Me.checkInDocumentAsync(Document_1, boolean_2, Nothing)
    End Sub
    
    Public Overloads Sub checkInDocumentAsync(ByVal Document_1 As Document, ByVal boolean_2 As Boolean, ByVal userState As Object)
        ' The delegate is created the first time and reused after that, so repeated calls do not
        ' allocate a new callback. It also means every checkInDocument call completes through the
        ' same handler.
        If (Me.checkInDocumentOperationCompleted Is Nothing) Then
            Me.checkInDocumentOperationCompleted = AddressOf Me.OncheckInDocumentOperationCompleted
        End If
        ' Returns at once. The base class refuses a non-null userState that an earlier call is
        ' still using, so each pending call needs its own state object.
        Me.InvokeAsync("checkInDocument", New Object() {Document_1, boolean_2}, Me.checkInDocumentOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Runs once per checkInDocumentAsync call and turns the generic completion data into the
    ''' operation's own event arguments.
    ''' </summary>
    Private Sub OncheckInDocumentOperationCompleted(ByVal arg As Object)
        If (Not (Me.checkInDocumentCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The event arguments receive the whole Results array, and the DocumentDataResponse is
            ' at index 0 of that array.
            RaiseEvent checkInDocumentCompleted(Me, New checkInDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Has the same parameters, namespaces and result type as checkInDocument. Only the operation
    ''' name string decides which remote operation runs.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function checkOutDocument(ByVal Document_1 As Document, ByVal boolean_2 As Boolean) As <System.Xml.Serialization.SoapElementAttribute("result")> DocumentDataResponse
        ' Sends the Document and the flag as the first and second positional parts of the request.
        Dim results() As Object = Me.Invoke("checkOutDocument", New Object() {Document_1, boolean_2})
        Return CType(results(0),DocumentDataResponse)
    End Function
    
    ''' <summary>
    ''' Must be paired with EndcheckOutDocument. Passing this IAsyncResult to EndcheckInDocument
    ''' would also compile, because both cast element 0 to the same type.
    ''' </summary>
    Public Function BegincheckOutDocument(ByVal Document_1 As Document, ByVal boolean_2 As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("checkOutDocument", New Object() {Document_1, boolean_2}, callback, asyncState)
    End Function
    
    Public Function EndcheckOutDocument(ByVal asyncResult As System.IAsyncResult) As DocumentDataResponse
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DocumentDataResponse)
    End Function
    
    Public Overloads Sub checkOutDocumentAsync(ByVal Document_1 As Document, ByVal boolean_2 As Boolean)
        Me.checkOutDocumentAsync(Document_1, boolean_2, Nothing)
    End Sub
    
    ''' <summary>
    ''' Uses its own completion delegate field, so check-out completions raise
    ''' checkOutDocumentCompleted and never checkInDocumentCompleted.
    ''' </summary>
    Public Overloads Sub checkOutDocumentAsync(ByVal Document_1 As Document, ByVal boolean_2 As Boolean, ByVal userState As Object)
        If (Me.checkOutDocumentOperationCompleted Is Nothing) Then
            Me.checkOutDocumentOperationCompleted = AddressOf Me.OncheckOutDocumentOperationCompleted
        End If
        Me.InvokeAsync("checkOutDocument", New Object() {Document_1, boolean_2}, Me.checkOutDocumentOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Without a subscriber to checkOutDocumentCompleted, an error from an async check-out is
    ''' dropped without any notice.
    ''' </summary>
    Private Sub OncheckOutDocumentOperationCompleted(ByVal arg As Object)
        If (Not (Me.checkOutDocumentCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent checkOutDocumentCompleted(Me, New checkOutDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends three string parameters. Their names, String_1 to String_3, become the element names
    ''' in the request.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function checkRule(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> RuleLogEntry()
        ' The three strings are matched by position. Swapping two arguments sends each value under
        ' the other element name, and the compiler cannot catch it because all three are String.
        Dim results() As Object = Me.Invoke("checkRule", New Object() {String_1, String_2, String_3})
        ' The result is cast to an array of RuleLogEntry. If the response holds no array, the
        ' caller gets Nothing, not an empty array, so check for Nothing before looping.
        Return CType(results(0),RuleLogEntry())
    End Function
    
    Public Function BegincheckRule(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The same three strings, in the same order, go into the array that BeginInvoke sends.
        Return Me.BeginInvoke("checkRule", New Object() {String_1, String_2, String_3}, callback, asyncState)
    End Function
    
    Public Function EndcheckRule(ByVal asyncResult As System.IAsyncResult) As RuleLogEntry()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),RuleLogEntry())
    End Function
    
    Public Overloads Sub checkRuleAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
        Me.checkRuleAsync(String_1, String_2, String_3, Nothing)
    End Sub
    
    ''' <summary>
    ''' Shares its shape with the other Async overloads: the delegate is created on first use, and
    ''' then the call is queued with the caller's userState.
    ''' </summary>
    Public Overloads Sub checkRuleAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
        If (Me.checkRuleOperationCompleted Is Nothing) Then
            Me.checkRuleOperationCompleted = AddressOf Me.OncheckRuleOperationCompleted
        End If
        Me.InvokeAsync("checkRule", New Object() {String_1, String_2, String_3}, Me.checkRuleOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises checkRuleCompleted with the full results, so a handler can read the RuleLogEntry
    ''' array only when Error is Nothing.
    ''' </summary>
    Private Sub OncheckRuleOperationCompleted(ByVal arg As Object)
        If (Not (Me.checkRuleCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent checkRuleCompleted(Me, New checkRuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes a single string and returns the same RuleLogEntry array type as checkRule.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function checkRuleByID(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> RuleLogEntry()
        ' An array with one element, because the operation has exactly one parameter.
        Dim results() As Object = Me.Invoke("checkRuleByID", New Object() {String_1})
        Return CType(results(0),RuleLogEntry())
    End Function
    
    Public Function BegincheckRuleByID(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("checkRuleByID", New Object() {String_1}, callback, asyncState)
    End Function
    
    Public Function EndcheckRuleByID(ByVal asyncResult As System.IAsyncResult) As RuleLogEntry()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),RuleLogEntry())
    End Function
    
    Public Overloads Sub checkRuleByIDAsync(ByVal String_1 As String)
        Me.checkRuleByIDAsync(String_1, Nothing)
    End Sub
    
    Public Overloads Sub checkRuleByIDAsync(ByVal String_1 As String, ByVal userState As Object)
        ' checkRuleByIDOperationCompleted is kept apart from the checkRule delegate, so the two
        ' calls, which return the same type, still raise separate events.
        If (Me.checkRuleByIDOperationCompleted Is Nothing) Then
            Me.checkRuleByIDOperationCompleted = AddressOf Me.OncheckRuleByIDOperationCompleted
        End If
        Me.InvokeAsync("checkRuleByID", New Object() {String_1}, Me.checkRuleByIDOperationCompleted, userState)
    End Sub
    
    Private Sub OncheckRuleByIDOperationCompleted(ByVal arg As Object)
        If (Not (Me.checkRuleByIDCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent checkRuleByIDCompleted(Me, New checkRuleByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes two strings and returns RuleLogEntry entries. The order of the two strings is
    ''' significant for the same reason as in checkRule.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function checkRulesByAssociation(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> RuleLogEntry()
        ' String_1 is sent first and String_2 second.
        Dim results() As Object = Me.Invoke("checkRulesByAssociation", New Object() {String_1, String_2})
        Return CType(results(0),RuleLogEntry())
    End Function
    
    Public Function BegincheckRulesByAssociation(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("checkRulesByAssociation", New Object() {String_1, String_2}, callback, asyncState)
    End Function
    
    Public Function EndcheckRulesByAssociation(ByVal asyncResult As System.IAsyncResult) As RuleLogEntry()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),RuleLogEntry())
    End Function
    
    Public Overloads Sub checkRulesByAssociationAsync(ByVal String_1 As String, ByVal String_2 As String)
        Me.checkRulesByAssociationAsync(String_1, String_2, Nothing)
    End Sub
    
    ''' <summary>
    ''' A non-null userState that is still pending from an earlier checkRulesByAssociation call is
    ''' rejected before any request is sent.
    ''' </summary>
    Public Overloads Sub checkRulesByAssociationAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
        If (Me.checkRulesByAssociationOperationCompleted Is Nothing) Then
            Me.checkRulesByAssociationOperationCompleted = AddressOf Me.OncheckRulesByAssociationOperationCompleted
        End If
        Me.InvokeAsync("checkRulesByAssociation", New Object() {String_1, String_2}, Me.checkRulesByAssociationOperationCompleted, userState)
    End Sub
    
    Private Sub OncheckRulesByAssociationOperationCompleted(ByVal arg As Object)
        If (Not (Me.checkRulesByAssociationCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent checkRulesByAssociationCompleted(Me, New checkRulesByAssociationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Returns a Boolean result for a DesignMap argument, which is serialized with the SOAP
    ''' encoding rules that the RPC attribute selects.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function commitComponent(ByVal DesignMap_1 As DesignMap) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
        Dim results() As Object = Me.Invoke("commitComponent", New Object() {DesignMap_1})
        ' Converting Nothing to Boolean with CType gives False, so an empty result element looks
        ' the same as a False reply.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BegincommitComponent(ByVal DesignMap_1 As DesignMap, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("commitComponent", New Object() {DesignMap_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Same conversion as the blocking call: a missing result reads as False, while a fault is
    ''' rethrown by EndInvoke.
    ''' </summary>
    Public Function EndcommitComponent(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub commitComponentAsync(ByVal DesignMap_1 As DesignMap)
        Me.commitComponentAsync(DesignMap_1, Nothing)
    End Sub
    
    Public Overloads Sub commitComponentAsync(ByVal DesignMap_1 As DesignMap, ByVal userState As Object)
        ' Once set, the delegate field keeps this proxy instance reachable from it. That is
        ' harmless, because the field lives on the instance itself.
        If (Me.commitComponentOperationCompleted Is Nothing) Then
            Me.commitComponentOperationCompleted = AddressOf Me.OncommitComponentOperationCompleted
        End If
        Me.InvokeAsync("commitComponent", New Object() {DesignMap_1}, Me.commitComponentOperationCompleted, userState)
    End Sub
    
    Private Sub OncommitComponentOperationCompleted(ByVal arg As Object)
        If (Not (Me.commitComponentCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The Boolean result stays inside Results. It is not unwrapped at this point, and only
            ' the event argument type gives access to it.
            RaiseEvent commitComponentCompleted(Me, New commitComponentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes the same DesignMap argument type and returns the same Boolean type as commitComponent,
    ''' but invokes a different remote operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function commitDesignMap(ByVal DesignMap_1 As DesignMap) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
        Dim results() As Object = Me.Invoke("commitDesignMap", New Object() {DesignMap_1})
        ' Here too a missing result turns into False through the CType conversion.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BegincommitDesignMap(ByVal DesignMap_1 As DesignMap, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("commitDesignMap", New Object() {DesignMap_1}, callback, asyncState)
    End Function
    
    Public Function EndcommitDesignMap(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub commitDesignMapAsync(ByVal DesignMap_1 As DesignMap)
        Me.commitDesignMapAsync(DesignMap_1, Nothing)
    End Sub
    
    Public Overloads Sub commitDesignMapAsync(ByVal DesignMap_1 As DesignMap, ByVal userState As Object)
        ' The commitDesignMap completion delegate is created only on the first async call and then
        ' reused.
        If (Me.commitDesignMapOperationCompleted Is Nothing) Then
            Me.commitDesignMapOperationCompleted = AddressOf Me.OncommitDesignMapOperationCompleted
        End If
        Me.InvokeAsync("commitDesignMap", New Object() {DesignMap_1}, Me.commitDesignMapOperationCompleted, userState)
    End Sub
    
    Private Sub OncommitDesignMapOperationCompleted(ByVal arg As Object)
        If (Not (Me.commitDesignMapCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent commitDesignMapCompleted(Me, New commitDesignMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends a single string and gets back a Boolean result.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function commitNode(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
        Dim results() As Object = Me.Invoke("commitNode", New Object() {String_1})
        ' A Nothing result converts to False, and a value that is not Boolean-compatible throws
        ' InvalidCastException.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BegincommitNode(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("commitNode", New Object() {String_1}, callback, asyncState)
    End Function
    
    Public Function EndcommitNode(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub commitNodeAsync(ByVal String_1 As String)
        Me.commitNodeAsync(String_1, Nothing)
    End Sub
    
    Public Overloads Sub commitNodeAsync(ByVal String_1 As String, ByVal userState As Object)
        ' Separate from the other commit delegates, so commitNodeCompleted fires only for
        ' commitNode calls.
        If (Me.commitNodeOperationCompleted Is Nothing) Then
            Me.commitNodeOperationCompleted = AddressOf Me.OncommitNodeOperationCompleted
        End If
        Me.InvokeAsync("commitNode", New Object() {String_1}, Me.commitNodeOperationCompleted, userState)
    End Sub
    
    Private Sub OncommitNodeOperationCompleted(ByVal arg As Object)
        If (Not (Me.commitNodeCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent commitNodeCompleted(Me, New commitNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes one search-criteria object and returns an array of Document objects.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function documentAttributeSearch(ByVal DocumentAttributeSearchCriteria_1 As DocumentAttributeSearchCriteria) As <System.Xml.Serialization.SoapElementAttribute("result")> Document()
        Dim results() As Object = Me.Invoke("documentAttributeSearch", New Object() {DocumentAttributeSearchCriteria_1})
        ' A response without an array gives Nothing. Callers should handle both Nothing and a
        ' zero-length array as "no matches".
        Return CType(results(0),Document())
    End Function
    
    Public Function BegindocumentAttributeSearch(ByVal DocumentAttributeSearchCriteria_1 As DocumentAttributeSearchCriteria, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The criteria object is the only positional parameter, so the array holds one element.
        Return Me.BeginInvoke("documentAttributeSearch", New Object() {DocumentAttributeSearchCriteria_1}, callback, asyncState)
    End Function
    
    Public Function EnddocumentAttributeSearch(ByVal asyncResult As System.IAsyncResult) As Document()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Document())
    End Function
    
    Public Overloads Sub documentAttributeSearchAsync(ByVal DocumentAttributeSearchCriteria_1 As DocumentAttributeSearchCriteria)
        Me.documentAttributeSearchAsync(DocumentAttributeSearchCriteria_1, Nothing)
    End Sub
    
    Public Overloads Sub documentAttributeSearchAsync(ByVal DocumentAttributeSearchCriteria_1 As DocumentAttributeSearchCriteria, ByVal userState As Object)
        If (Me.documentAttributeSearchOperationCompleted Is Nothing) Then
            Me.documentAttributeSearchOperationCompleted = AddressOf Me.OndocumentAttributeSearchOperationCompleted
        End If
        ' Search results arrive later through documentAttributeSearchCompleted and are never
        ' returned from this call.
        Me.InvokeAsync("documentAttributeSearch", New Object() {DocumentAttributeSearchCriteria_1}, Me.documentAttributeSearchOperationCompleted, userState)
    End Sub
    
    Private Sub OndocumentAttributeSearchOperationCompleted(ByVal arg As Object)
        If (Not (Me.documentAttributeSearchCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent documentAttributeSearchCompleted(Me, New documentAttributeSearchCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' The operation has no parameters and no return value, so the method is declared as a Sub.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Sub doesNothing()
        ' New Object(-1) {} creates a zero-length array, because -1 is its upper bound. Invoke
        ' still sends a request, waits for the reply and throws on a fault, even though its result
        ' array is ignored.
        Me.Invoke("doesNothing", New Object(-1) {})
    End Sub
    
    Public Function BegindoesNothing(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Also sends an empty parameter array. The matching End method returns nothing.
        Return Me.BeginInvoke("doesNothing", New Object(-1) {}, callback, asyncState)
    End Function
    
    Public Sub EnddoesNothing(ByVal asyncResult As System.IAsyncResult)
        ' EndInvoke is still required. It finishes the call and surfaces any fault, and its result
        ' is ignored because there is no return value.
        Me.EndInvoke(asyncResult)
    End Sub
    
    Public Overloads Sub doesNothingAsync()
        Me.doesNothingAsync(Nothing)
    End Sub
    
    Public Overloads Sub doesNothingAsync(ByVal userState As Object)
        If (Me.doesNothingOperationCompleted Is Nothing) Then
            Me.doesNothingOperationCompleted = AddressOf Me.OndoesNothingOperationCompleted
        End If
        ' Passes the same zero-length array as the blocking call.
        Me.InvokeAsync("doesNothing", New Object(-1) {}, Me.doesNothingOperationCompleted, userState)
    End Sub
    
    Private Sub OndoesNothingOperationCompleted(ByVal arg As Object)
        If (Not (Me.doesNothingCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Uses plain AsyncCompletedEventArgs with no Results, because the operation returns
            ' nothing. Handlers can only inspect Error, Cancelled and UserState.
            RaiseEvent doesNothingCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes a DownloadLiveServerDataRequest and replies with a Boolean result.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function downloadLiveServerData(ByVal DownloadLiveServerDataRequest_1 As DownloadLiveServerDataRequest) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
        Dim results() As Object = Me.Invoke("downloadLiveServerData", New Object() {DownloadLiveServerDataRequest_1})
        ' Nothing converts to False here as well, so "no result" and "False" look the same to the
        ' caller.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BegindownloadLiveServerData(ByVal DownloadLiveServerDataRequest_1 As DownloadLiveServerDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("downloadLiveServerData", New Object() {DownloadLiveServerDataRequest_1}, callback, asyncState)
    End Function
    
    Public Function EnddownloadLiveServerData(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub downloadLiveServerDataAsync(ByVal DownloadLiveServerDataRequest_1 As DownloadLiveServerDataRequest)
        Me.downloadLiveServerDataAsync(DownloadLiveServerDataRequest_1, Nothing)
    End Sub
    
    Public Overloads Sub downloadLiveServerDataAsync(ByVal DownloadLiveServerDataRequest_1 As DownloadLiveServerDataRequest, ByVal userState As Object)
        ' The delegate field is checked on every call but assigned only once.
        If (Me.downloadLiveServerDataOperationCompleted Is Nothing) Then
            Me.downloadLiveServerDataOperationCompleted = AddressOf Me.OndownloadLiveServerDataOperationCompleted
        End If
        Me.InvokeAsync("downloadLiveServerData", New Object() {DownloadLiveServerDataRequest_1}, Me.downloadLiveServerDataOperationCompleted, userState)
    End Sub
    
    Private Sub OndownloadLiveServerDataOperationCompleted(ByVal arg As Object)
        If (Not (Me.downloadLiveServerDataCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent downloadLiveServerDataCompleted(Me, New downloadLiveServerDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes no arguments and returns a DownloadLiveServerDataRequest, which is the same type that
    ''' downloadLiveServerData takes as its argument.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function dummy() As <System.Xml.Serialization.SoapElementAttribute("result")> DownloadLiveServerDataRequest
        ' The empty parameter array matches the parameterless signature, and the reply is read
        ' from element 0.
        Dim results() As Object = Me.Invoke("dummy", New Object(-1) {})
        ' A response without a result element leaves the returned request as Nothing.
        Return CType(results(0),DownloadLiveServerDataRequest)
    End Function
    
    Public Function Begindummy(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("dummy", New Object(-1) {}, callback, asyncState)
    End Function
    
    Public Function Enddummy(ByVal asyncResult As System.IAsyncResult) As DownloadLiveServerDataRequest
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DownloadLiveServerDataRequest)
    End Function
    
    Public Overloads Sub dummyAsync()
        Me.dummyAsync(Nothing)
    End Sub
    
    Public Overloads Sub dummyAsync(ByVal userState As Object)
        If (Me.dummyOperationCompleted Is Nothing) Then
            Me.dummyOperationCompleted = AddressOf Me.OndummyOperationCompleted
        End If
        ' The callback is posted to the context captured at this point, so dummyCompleted is
        ' raised there.
        Me.InvokeAsync("dummy", New Object(-1) {}, Me.dummyOperationCompleted, userState)
    End Sub
    
    Private Sub OndummyOperationCompleted(ByVal arg As Object)
        If (Not (Me.dummyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent dummyCompleted(Me, New dummyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes a single string and returns an AccessEntry array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getAccessEntriesForProject(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> AccessEntry()
        Dim results() As Object = Me.Invoke("getAccessEntriesForProject", New Object() {String_1})
        ' The cast gives Nothing when no array comes back, and throws if element 0 holds some
        ' other type.
        Return CType(results(0),AccessEntry())
    End Function
    
    Public Function BegingetAccessEntriesForProject(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getAccessEntriesForProject", New Object() {String_1}, callback, asyncState)
    End Function
    
    Public Function EndgetAccessEntriesForProject(ByVal asyncResult As System.IAsyncResult) As AccessEntry()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),AccessEntry())
    End Function
    
    Public Overloads Sub getAccessEntriesForProjectAsync(ByVal String_1 As String)
        Me.getAccessEntriesForProjectAsync(String_1, Nothing)
    End Sub
    
    Public Overloads Sub getAccessEntriesForProjectAsync(ByVal String_1 As String, ByVal userState As Object)
        ' Has its own delegate and event, kept apart from getAccessEntriesForUser, which has the
        ' same parameter and result types.
        If (Me.getAccessEntriesForProjectOperationCompleted Is Nothing) Then
            Me.getAccessEntriesForProjectOperationCompleted = AddressOf Me.OngetAccessEntriesForProjectOperationCompleted
        End If
        Me.InvokeAsync("getAccessEntriesForProject", New Object() {String_1}, Me.getAccessEntriesForProjectOperationCompleted, userState)
    End Sub
    
    Private Sub OngetAccessEntriesForProjectOperationCompleted(ByVal arg As Object)
        If (Not (Me.getAccessEntriesForProjectCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The AccessEntry array is still inside Results at index 0 when it reaches the
            ' handler.
            RaiseEvent getAccessEntriesForProjectCompleted(Me, New getAccessEntriesForProjectCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Mirrors getAccessEntriesForProject: one string in, an AccessEntry array out. Only the
    ''' operation name sent to the server is different.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getAccessEntriesForUser(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> AccessEntry()
        ' Invoke finds this method by the string "getAccessEntriesForUser", so the string and the
        ' method name must stay the same.
        Dim results() As Object = Me.Invoke("getAccessEntriesForUser", New Object() {String_1})
        Return CType(results(0),AccessEntry())
    End Function
    
    Public Function BegingetAccessEntriesForUser(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The IAsyncResult returned here must later be passed to EndgetAccessEntriesForUser to get
        ' the entries and any error.
        Return Me.BeginInvoke("getAccessEntriesForUser", New Object() {String_1}, callback, asyncState)
    End Function
    
    Public Function EndgetAccessEntriesForUser(ByVal asyncResult As System.IAsyncResult) As AccessEntry()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Casts element 0 to an AccessEntry array, giving Nothing when no array is present.
        Return CType(results(0),AccessEntry())
    End Function
    
    Public Overloads Sub getAccessEntriesForUserAsync(ByVal String_1 As String)
        Me.getAccessEntriesForUserAsync(String_1, Nothing)
    End Sub
    
    Public Overloads Sub getAccessEntriesForUserAsync(ByVal String_1 As String, ByVal userState As Object)
        ' Sets the completion delegate on the first call, and later calls reuse it.
        If (Me.getAccessEntriesForUserOperationCompleted Is Nothing) Then
            Me.getAccessEntriesForUserOperationCompleted = AddressOf Me.OngetAccessEntriesForUserOperationCompleted
        End If
        ' Returns before the server answers. Results arrive through
        ' getAccessEntriesForUserCompleted, and only if a handler is attached.
        Me.InvokeAsync("getAccessEntriesForUser", New Object() {String_1}, Me.getAccessEntriesForUserOperationCompleted, userState)
    End Sub
    
    Private Sub OngetAccessEntriesForUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.getAccessEntriesForUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Hands the raw results, any error, the cancel flag and the caller's state on to
            ' subscribers in a single event argument object.
            RaiseEvent getAccessEntriesForUserCompleted(Me, New getAccessEntriesForUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
End Class

End Namespace
