' Client proxy for a SOAP service that sends remove, get and update requests and reads back their
' replies. Most operations can be reached four ways: a blocking call, a Begin/End pair, an Async
' method that reports through an event, and a private handler that raises that event. Each way
' passes the operation name and an ordered argument array to the inherited Invoke, BeginInvoke or
' InvokeAsync. The reply comes back as an Object array whose first element is cast to the declared
' type. The event path keeps one delegate field per operation, built on the first Async call and
' reused after that.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Runs when an InvokeAsync call for removeDesignMapNode finishes. The base class passes an
        ''' InvokeCompletedEventArgs typed as Object, so the cast below holds for any callback
        ''' routed through InvokeAsync.
        ''' </summary>
        Private Sub OnremoveDesignMapNodeOperationCompleted(ByVal arg As Object)
            ' VB keeps the subscribers of the removeDesignMapNodeCompleted event in the hidden
            ' field removeDesignMapNodeCompletedEvent. Is binds tighter than Not, so this reads
            ' "the field is not Nothing". With no subscribers the outcome is dropped, including
            ' any Error.
            If (Not (Me.removeDesignMapNodeCompletedEvent) Is Nothing) Then
                ' Holding the cast in a typed local lets the four properties below be read without
                ' repeating the conversion.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on as they stand. A failed or
                ' cancelled call still raises the event, and the subscriber learns of the failure
                ' through Error rather than through an exception.
                RaiseEvent removeDesignMapNodeCompleted(Me, New removeDesignMapNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeDocument(ByVal Document_1 As Document) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The base class finds the SOAP metadata (the RPC attribute, the namespaces and the
            ' parameter list) by this name, so the string must match the attributed method. The
            ' element order must match the parameter order. The call blocks until the reply
            ' arrives, and a SOAP fault comes out here as an exception.
            Dim results() As Object = Me.Invoke("removeDocument", New Object() {Document_1})
            ' Element 0 holds the value read from the "result" element. Under Option Strict Off,
            ' CType turns a Nothing value into False instead of throwing, so False can mean a
            ' negative reply or a missing value.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveDocument(ByVal Document_1 As Document, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking. No attribute sits on this method because
            ' the metadata is taken from removeDocument by name. The callback runs once the reply
            ' is in, and asyncState comes back as its AsyncState.
            Return Me.BeginInvoke("removeDocument", New Object() {Document_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveDocument(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke waits if the call is still running. It rethrows any transport error or
            ' SOAP fault, so failures on the Begin path show up here and not in Begin. It must be
            ' given the IAsyncResult from BeginremoveDocument.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Uses the same conversion as the blocking call, so both paths give the same Boolean
            ' for the same reply, Nothing included.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeDocumentAsync(ByVal Document_1 As Document)
            ' Passes Nothing as userState. The Completed event then cannot tell this call apart
            ' from other pending removeDocument calls, and the caller has no token of its own to
            ' give to CancelAsync.
            Me.removeDocumentAsync(Document_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeDocumentAsync(ByVal Document_1 As Document, ByVal userState As Object)
            ' The delegate is built once per client instance, on the first async call, and reused
            ' by every later removeDocument InvokeAsync. If the field were cleared it would simply
            ' be rebuilt here.
            If (Me.removeDocumentOperationCompleted Is Nothing) Then
                ' Points at the handler of this same operation, so its completions raise
                ' removeDocumentCompleted and no other event.
                Me.removeDocumentOperationCompleted = AddressOf Me.OnremoveDocumentOperationCompleted
            End If
            ' InvokeAsync returns at once. On completion the base class calls the delegate, and
            ' userState travels unchanged into the event args so the subscriber can match replies
            ' to requests.
            Me.InvokeAsync("removeDocument", New Object() {Document_1}, Me.removeDocumentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same shape as the design-map handler, but it raises removeDocumentCompleted with its own
        ''' args type.
        ''' </summary>
        Private Sub OnremoveDocumentOperationCompleted(ByVal arg As Object)
            ' The subscriber check happens only once, when the call completes. A handler attached
            ' after that point never sees this result.
            If (Not (Me.removeDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean sits inside Results. On a failed call Error is set and that value
                ' should not be trusted.
                RaiseEvent removeDocumentCompleted(Me, New removeDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeDocumentAttribute(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute) As <System.Xml.Serialization.SoapElementAttribute("result")> Document
            ' Two arguments are sent in signature order: the Document first, then the
            ' DocumentAttribute. Swapping them in the array would put each value under the other
            ' parameter's name in the message.
            Dim results() As Object = Me.Invoke("removeDocumentAttribute", New Object() {Document_1, DocumentAttribute_2})
            ' Unlike the Boolean operations, the reply here is a Document. CType leaves a Nothing
            ' reply as Nothing, so callers can get null as well as an object. A reply of another
            ' type throws InvalidCastException.
            Return CType(results(0),Document)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveDocumentAttribute(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends both arguments in the same order as the blocking call. The metadata is still
            ' looked up through the name removeDocumentAttribute.
            Return Me.BeginInvoke("removeDocumentAttribute", New Object() {Document_1, DocumentAttribute_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveDocumentAttribute(ByVal asyncResult As System.IAsyncResult) As Document
            ' Any fault from the call started by BeginremoveDocumentAttribute is rethrown here,
            ' before the cast is tried.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Converts to Document the same way as the blocking call, so Nothing passes through
            ' unchanged.
            Return CType(results(0),Document)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeDocumentAttributeAsync(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute)
            ' Forwards both arguments with a Nothing userState, so every completion raised through
            ' this overload carries the same empty token.
            Me.removeDocumentAttributeAsync(Document_1, DocumentAttribute_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeDocumentAttributeAsync(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute, ByVal userState As Object)
            ' Each operation has its own delegate field. Completions of removeDocumentAttribute
            ' therefore never reach the removeDocument handler, even when both calls are pending
            ' at the same time.
            If (Me.removeDocumentAttributeOperationCompleted Is Nothing) Then
                Me.removeDocumentAttributeOperationCompleted = AddressOf Me.OnremoveDocumentAttributeOperationCompleted
            End If
            ' The argument array is built at call time. The operation string must name the
            ' synchronous method, because this Async method carries no attribute of its own.
            Me.InvokeAsync("removeDocumentAttribute", New Object() {Document_1, DocumentAttribute_2}, Me.removeDocumentAttributeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs on completion of removeDocumentAttribute and passes the outcome to
        ''' removeDocumentAttributeCompleted subscribers, if there are any.
        ''' </summary>
        Private Sub OnremoveDocumentAttributeOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeDocumentAttributeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' On success, Results holds the deserialized Document in element 0. When Error is
                ' set, that slot should not be relied on.
                RaiseEvent removeDocumentAttributeCompleted(Me, New removeDocumentAttributeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeGroup(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends a single string as the only parameter. An empty array or a wrong count would
            ' not match the parameter list the metadata expects.
            Dim results() As Object = Me.Invoke("removeGroup", New Object() {String_1})
            ' A Nothing result becomes False, just as in the other Boolean operations.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveGroup(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback may run on a worker thread, so any UI work inside it needs marshalling.
            ' The Async overloads leave that to the base class instead.
            Return Me.BeginInvoke("removeGroup", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveGroup(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Blocks until the removeGroup call finishes if it is still pending. Call it once per
            ' IAsyncResult.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeGroupAsync(ByVal String_1 As String)
            ' Provided for callers who need no correlation token. All such calls report through
            ' removeGroupCompleted with the same null UserState.
            Me.removeGroupAsync(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeGroupAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Only the first removeGroupAsync call builds the delegate. Later calls find the field
            ' already set and skip this branch.
            If (Me.removeGroupOperationCompleted Is Nothing) Then
                Me.removeGroupOperationCompleted = AddressOf Me.OnremoveGroupOperationCompleted
            End If
            ' userState is not sent to the server. It stays on the client and is only handed back
            ' in the completion args.
            Me.InvokeAsync("removeGroup", New Object() {String_1}, Me.removeGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion path for removeGroup. It casts the base-class argument and raises
        ''' removeGroupCompleted only when a subscriber exists.
        ''' </summary>
        Private Sub OnremoveGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeGroupCompleted(Me, New removeGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeKeywordAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The three strings go out in positional order. Because all three have the same type,
            ' a mix-up of String_1, String_2 and String_3 compiles without error and only shows in
            ' the server's behaviour.
            Dim results() As Object = Me.Invoke("removeKeywordAction", New Object() {String_1, String_2, String_3})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveKeywordAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Carries the same three strings, in the same order, as the blocking
            ' removeKeywordAction.
            Return Me.BeginInvoke("removeKeywordAction", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveKeywordAction(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' The Boolean from the server is read only after EndInvoke has confirmed that no fault
            ' occurred.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeKeywordActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            ' Forwards the three strings unchanged and adds Nothing as the fourth, userState
            ' argument.
            Me.removeKeywordActionAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeKeywordActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' Builds the removeKeywordAction delegate lazily, once per instance, just as every
            ' other operation in this class does.
            If (Me.removeKeywordActionOperationCompleted Is Nothing) Then
                Me.removeKeywordActionOperationCompleted = AddressOf Me.OnremoveKeywordActionOperationCompleted
            End If
            ' The operation name and the argument order must both match the synchronous
            ' removeKeywordAction for the request to serialize correctly.
            Me.InvokeAsync("removeKeywordAction", New Object() {String_1, String_2, String_3}, Me.removeKeywordActionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeKeywordActionCompleted with the unchanged outcome, whether the call
        ''' succeeded, failed or was cancelled.
        ''' </summary>
        Private Sub OnremoveKeywordActionOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeKeywordActionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeKeywordActionCompleted(Me, New removeKeywordActionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends a whole KnowledgeStore object. It is serialized as a SOAP-encoded parameter,
            ' so it must be of a type the serializer can handle.
            Dim results() As Object = Me.Invoke("removeKnowledgeStore", New Object() {KnowledgeStore_1})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form of removeKnowledgeStore. The returned IAsyncResult is what
            ' EndremoveKnowledgeStore needs.
            Return Me.BeginInvoke("removeKnowledgeStore", New Object() {KnowledgeStore_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveKnowledgeStore(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Rethrows any error from the knowledge-store call before the Boolean is read.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore)
            ' Convenience overload that supplies a Nothing userState.
            Me.removeKnowledgeStoreAsync(KnowledgeStore_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal userState As Object)
            ' Lazy delegate creation, kept separate from the one used by removeKnowledgeStore2.
            If (Me.removeKnowledgeStoreOperationCompleted Is Nothing) Then
                Me.removeKnowledgeStoreOperationCompleted = AddressOf Me.OnremoveKnowledgeStoreOperationCompleted
            End If
            ' The KnowledgeStore instance is placed in the argument array as given. The request is
            ' built by the base class from that array.
            Me.InvokeAsync("removeKnowledgeStore", New Object() {KnowledgeStore_1}, Me.removeKnowledgeStoreOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Relays the completion of removeKnowledgeStore to its own event, and does nothing when no
        ''' one is subscribed.
        ''' </summary>
        Private Sub OnremoveKnowledgeStoreOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeKnowledgeStoreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeKnowledgeStoreCompleted(Me, New removeKnowledgeStoreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeKnowledgeStore2(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Operations are looked up by name, so the object form and this string form cannot
            ' share the name removeKnowledgeStore. This variant sends one string under the name
            ' removeKnowledgeStore2.
            Dim results() As Object = Me.Invoke("removeKnowledgeStore2", New Object() {String_1})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveKnowledgeStore2(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of the string variant. Passing "removeKnowledgeStore" here instead would
            ' serialize against the object signature and fail.
            Return Me.BeginInvoke("removeKnowledgeStore2", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveKnowledgeStore2(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' A Nothing reply converts to False, the same as in the object variant.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeKnowledgeStore2Async(ByVal String_1 As String)
            ' Supplies Nothing as userState and forwards the string unchanged.
            Me.removeKnowledgeStore2Async(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeKnowledgeStore2Async(ByVal String_1 As String, ByVal userState As Object)
            ' This delegate field belongs only to removeKnowledgeStore2, so its events never reach
            ' removeKnowledgeStoreCompleted subscribers.
            If (Me.removeKnowledgeStore2OperationCompleted Is Nothing) Then
                Me.removeKnowledgeStore2OperationCompleted = AddressOf Me.OnremoveKnowledgeStore2OperationCompleted
            End If
            ' Queues the string variant. The outcome arrives through
            ' removeKnowledgeStore2Completed.
            Me.InvokeAsync("removeKnowledgeStore2", New Object() {String_1}, Me.removeKnowledgeStore2OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeKnowledgeStore2Completed with Results, Error, Cancelled and UserState
        ''' exactly as received.
        ''' </summary>
        Private Sub OnremoveKnowledgeStore2OperationCompleted(ByVal arg As Object)
            If (Not (Me.removeKnowledgeStore2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeKnowledgeStore2Completed(Me, New removeKnowledgeStore2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeLinkAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Three same-typed strings again, so correctness depends entirely on their position in
            ' the array.
            Dim results() As Object = Me.Invoke("removeLinkAction", New Object() {String_1, String_2, String_3})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveLinkAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same operation name and argument order as the blocking removeLinkAction.
            Return Me.BeginInvoke("removeLinkAction", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveLinkAction(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Converts element 0 of the finished call to Boolean once EndInvoke has returned
            ' without throwing.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeLinkActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            ' Resolves by argument count to the four-argument removeLinkActionAsync overload,
            ' which builds the delegate and starts the call.
            Me.removeLinkActionAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Sub removeNodeTypeAttributes(ByVal arrayOfNodeTypeAttribute_1() As NodeTypeAttribute)
            ' The array is wrapped as a single element of a new Object array. Passing the
            ' NodeTypeAttribute array directly would let array covariance spread its items out as
            ' separate parameters. Any result is discarded, so returning without an exception is
            ' the only sign of success.
            Me.Invoke("removeNodeTypeAttributes", New Object() {arrayOfNodeTypeAttribute_1})
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getNodeTypeAttributes(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeTypeAttribute()
            ' Sends one string and expects an array of NodeTypeAttribute as the "result" element.
            Dim results() As Object = Me.Invoke("getNodeTypeAttributes", New Object() {String_1})
            ' A Nothing reply stays Nothing and an empty reply gives a zero-length array, so
            ' callers should handle both before looping.
            Return CType(results(0),NodeTypeAttribute())
        End Function
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateNodeTypeAttributes(ByVal arrayOfNodeTypeAttribute_1() As NodeTypeAttribute) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeTypeAttribute()
            ' Sends the whole array as one parameter, wrapped the same way as in
            ' removeNodeTypeAttributes.
            Dim results() As Object = Me.Invoke("updateNodeTypeAttributes", New Object() {arrayOfNodeTypeAttribute_1})
            ' The returned elements are new objects deserialized from the reply, not the instances
            ' that were passed in. Changes the server made are visible only through this returned
            ' array.
            Return CType(results(0),NodeTypeAttribute())
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeLinkActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' The four-argument overload that does the work for removeLinkActionAsync. It sets up
            ' the delegate on first use.
            If (Me.removeLinkActionOperationCompleted Is Nothing) Then
                Me.removeLinkActionOperationCompleted = AddressOf Me.OnremoveLinkActionOperationCompleted
            End If
            ' Passes the three strings in their original order, along with the caller's userState.
            Me.InvokeAsync("removeLinkAction", New Object() {String_1, String_2, String_3}, Me.removeLinkActionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for removeLinkAction. It raises removeLinkActionCompleted only when
        ''' that event has subscribers.
        ''' </summary>
        Private Sub OnremoveLinkActionOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeLinkActionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeLinkActionCompleted(Me, New removeLinkActionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeLinkType(ByVal DesignMapLinkType_1 As DesignMapLinkType) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends a DesignMapLinkType object and reads a Boolean from the "result" element.
            Dim results() As Object = Me.Invoke("removeLinkType", New Object() {DesignMapLinkType_1})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveLinkType(ByVal DesignMapLinkType_1 As DesignMapLinkType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of removeLinkType, using the same single-element argument array.
            Return Me.BeginInvoke("removeLinkType", New Object() {DesignMapLinkType_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveLinkType(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' A Nothing value turns into False, as in the other Boolean End methods.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeLinkTypeAsync(ByVal DesignMapLinkType_1 As DesignMapLinkType)
            ' Forwards the link type with a Nothing userState.
            Me.removeLinkTypeAsync(DesignMapLinkType_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeLinkTypeAsync(ByVal DesignMapLinkType_1 As DesignMapLinkType, ByVal userState As Object)
            ' The removeLinkType delegate is created only when the field is still Nothing, so
            ' later calls reuse it.
            If (Me.removeLinkTypeOperationCompleted Is Nothing) Then
                Me.removeLinkTypeOperationCompleted = AddressOf Me.OnremoveLinkTypeOperationCompleted
            End If
            ' Starts the call and returns at once. The outcome arrives through
            ' removeLinkTypeCompleted.
            Me.InvokeAsync("removeLinkType", New Object() {DesignMapLinkType_1}, Me.removeLinkTypeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Casts the base-class argument and raises removeLinkTypeCompleted with the unchanged
        ''' outcome.
        ''' </summary>
        Private Sub OnremoveLinkTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeLinkTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeLinkTypeCompleted(Me, New removeLinkTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeNodeFromView(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Two strings sent in signature order. Swapping them in the array would silently
            ' exchange their meaning on the server.
            Dim results() As Object = Me.Invoke("removeNodeFromView", New Object() {String_1, String_2})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveNodeFromView(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same two strings, in the same order, as the blocking removeNodeFromView.
            Return Me.BeginInvoke("removeNodeFromView", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveNodeFromView(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Reads the Boolean after EndInvoke has rethrown any fault.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeNodeFromViewAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' Supplies Nothing as userState.
            Me.removeNodeFromViewAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeNodeFromViewAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Lazy, one-time creation of the removeNodeFromView delegate.
            If (Me.removeNodeFromViewOperationCompleted Is Nothing) Then
                Me.removeNodeFromViewOperationCompleted = AddressOf Me.OnremoveNodeFromViewOperationCompleted
            End If
            ' Both strings travel with the caller's userState. Only the strings reach the server.
            Me.InvokeAsync("removeNodeFromView", New Object() {String_1, String_2}, Me.removeNodeFromViewOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeNodeFromViewCompleted only when something is subscribed to it.
        ''' </summary>
        Private Sub OnremoveNodeFromViewOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeNodeFromViewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeNodeFromViewCompleted(Me, New removeNodeFromViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeNodeStatus(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends a single string and returns the server's Boolean reply.
            Dim results() As Object = Me.Invoke("removeNodeStatus", New Object() {String_1})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveNodeStatus(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form of removeNodeStatus.
            Return Me.BeginInvoke("removeNodeStatus", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveNodeStatus(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' A Nothing reply converts to False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeNodeStatusAsync(ByVal String_1 As String)
            ' Overload without a correlation token.
            Me.removeNodeStatusAsync(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeNodeStatusAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Builds the removeNodeStatus delegate once and then keeps it on the instance.
            If (Me.removeNodeStatusOperationCompleted Is Nothing) Then
                Me.removeNodeStatusOperationCompleted = AddressOf Me.OnremoveNodeStatusOperationCompleted
            End If
            ' Queues removeNodeStatus. Completion is reported through removeNodeStatusCompleted.
            Me.InvokeAsync("removeNodeStatus", New Object() {String_1}, Me.removeNodeStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Passes Results, Error, Cancelled and UserState on as received.
        ''' </summary>
        Private Sub OnremoveNodeStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeNodeStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeNodeStatusCompleted(Me, New removeNodeStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeNodeType(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends one string. A SOAP fault comes out as an exception, not as a False return.
            Dim results() As Object = Me.Invoke("removeNodeType", New Object() {String_1})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveNodeType(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of removeNodeType.
            Return Me.BeginInvoke("removeNodeType", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveNodeType(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Converts element 0 only once EndInvoke has returned without throwing.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeNodeTypeAsync(ByVal String_1 As String)
            ' Forwards the string with a Nothing userState.
            Me.removeNodeTypeAsync(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeNodeTypeAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Sets up the removeNodeType delegate on first use.
            If (Me.removeNodeTypeOperationCompleted Is Nothing) Then
                Me.removeNodeTypeOperationCompleted = AddressOf Me.OnremoveNodeTypeOperationCompleted
            End If
            ' Starts the call and returns at once.
            Me.InvokeAsync("removeNodeType", New Object() {String_1}, Me.removeNodeTypeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeNodeTypeCompleted for subscribers and drops the outcome when there are
        ''' none.
        ''' </summary>
        Private Sub OnremoveNodeTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeNodeTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeNodeTypeCompleted(Me, New removeNodeTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeRule(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends one string and returns the Boolean read from the "result" element.
            Dim results() As Object = Me.Invoke("removeRule", New Object() {String_1})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveRule(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of removeRule, with the same single-string argument array.
            Return Me.BeginInvoke("removeRule", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveRule(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Rethrows any fault before converting the reply to Boolean.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeRuleAsync(ByVal String_1 As String)
            ' Supplies Nothing as userState.
            Me.removeRuleAsync(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeRuleAsync(ByVal String_1 As String, ByVal userState As Object)
            ' The removeRule delegate is created once and reused by later calls.
            If (Me.removeRuleOperationCompleted Is Nothing) Then
                Me.removeRuleOperationCompleted = AddressOf Me.OnremoveRuleOperationCompleted
            End If
            ' Starts removeRule asynchronously with the caller's token.
            Me.InvokeAsync("removeRule", New Object() {String_1}, Me.removeRuleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises removeRuleCompleted only when the event has subscribers.
        ''' </summary>
        Private Sub OnremoveRuleOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeRuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeRuleCompleted(Me, New removeRuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeRuleAssociation(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Three same-typed strings whose meaning depends only on their position. Keep the
            ' array order in step with the signature.
            Dim results() As Object = Me.Invoke("removeRuleAssociation", New Object() {String_1, String_2, String_3})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveRuleAssociation(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of removeRuleAssociation, with the arguments in the same order.
            Return Me.BeginInvoke("removeRuleAssociation", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveRuleAssociation(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' A Nothing reply becomes False after EndInvoke has surfaced any fault.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeRuleAssociationAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            ' Forwards the three strings with a Nothing userState.
            Me.removeRuleAssociationAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeRuleAssociationAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' Points the removeRuleAssociation delegate at its own completion handler the first
            ' time this method runs.
            If (Me.removeRuleAssociationOperationCompleted Is Nothing) Then
                Me.removeRuleAssociationOperationCompleted = AddressOf Me.OnremoveRuleAssociationOperationCompleted
            End If
            ' Starts the call with the three strings in order. The caller's userState is kept on
            ' the client for the completion args.
            Me.InvokeAsync("removeRuleAssociation", New Object() {String_1, String_2, String_3}, Me.removeRuleAssociationOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
