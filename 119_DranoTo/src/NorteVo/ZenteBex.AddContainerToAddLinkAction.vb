' Calls a remote SOAP service over HTTP, one RPC operation per method, by passing an operation
' name and an Object array of arguments to the Invoke family inherited from
' SoapHttpClientProtocol. Most operations come in three shapes: a blocking call that returns the
' typed result, a Begin/End pair built on BeginInvoke and EndInvoke, and an event-based Async
' call. In the Async shape, a callback delegate is cached in a per-operation field, and the
' matching private On…OperationCompleted method turns the base class's completion data into a
' typed Completed event. In every shape the reply comes back as an Object array whose first
' element is cast to the declared return type.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Runs when an addCPMNode call started through InvokeAsync finishes.
        ''' addCPMNodeCompletedEvent is the hidden backing delegate that Visual Basic creates for
        ''' the addCPMNodeCompleted event; testing it first means no event-args object is built when
        ''' nobody has subscribed.
        ''' </summary>
        Private Sub OnaddCPMNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.addCPMNodeCompletedEvent) Is Nothing) Then
                ' The base class hands over its completion data as a plain Object, so it is cast
                ' back to InvokeCompletedEventArgs here before its fields are read.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through unchanged, so a handler can
                ' tell a failed or cancelled call from a finished one and can match the reply to
                ' the userState it supplied.
                RaiseEvent addCPMNodeCompleted(Me, New addCPMNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The empty first argument sends an empty SOAPAction header, and both the request and
        ''' response wrappers use the namespace given here. In RPC style each parameter becomes an
        ''' element named after it, so renaming String_1 or String_2 changes what goes on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addContainer(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> ContainerTreeNode
            ' Invoke finds this method by the name passed in to read its SOAP attributes, so the
            ' string must match the method's own name exactly. The array order must follow the
            ' parameter order, because the values are serialized by position: addContainer("x",
            ' "y") sends String_1 = "x" and String_2 = "y".
            Dim results() As Object = Me.Invoke("addContainer", New Object() {String_1, String_2})
            ' The element named result in the reply is deserialized into results(0). A failed call
            ' throws from Invoke, for example a SoapException when the server returns a fault, so
            ' this cast is reached only on success.
            Return CType(results(0),ContainerTreeNode)
        End Function
        
        ''' <summary>
        ''' Sends the same addContainer request without blocking the caller. The callback runs when
        ''' the reply arrives, and asyncState comes back to it as the AsyncState of the returned
        ''' IAsyncResult.
        ''' </summary>
        Public Function BeginaddContainer(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addContainer", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Takes the IAsyncResult that BeginaddContainer returned. If the reply has not arrived
        ''' yet, EndInvoke waits for it.
        ''' </summary>
        Public Function EndaddContainer(ByVal asyncResult As System.IAsyncResult) As ContainerTreeNode
            ' Any failure of the call is rethrown here rather than from BeginaddContainer, so the
            ' try block belongs around this End call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContainerTreeNode)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing. The Completed event then carries Nothing as its
        ''' UserState, so several of these calls running at once cannot be told apart by it.
        ''' </summary>
        Public Overloads Sub addContainerAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.addContainerAsync(String_1, String_2, Nothing)
        End Sub
        
        Public Overloads Sub addContainerAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' The delegate is created on first use and stored in the field, so later
            ' addContainerAsync calls reuse one instance instead of allocating a new one each
            ' time.
            If (Me.addContainerOperationCompleted Is Nothing) Then
                Me.addContainerOperationCompleted = AddressOf Me.OnaddContainerOperationCompleted
            End If
            ' InvokeAsync returns at once. When the reply arrives, it runs the cached callback
            ' through the synchronization context that was current when this call was made, so in
            ' a UI application the Completed event is raised on the UI thread.
            Me.InvokeAsync("addContainer", New Object() {String_1, String_2}, Me.addContainerOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addContainerAsync. It does nothing when no handler is attached to
        ''' addContainerCompleted, because the backing delegate is Nothing in that case.
        ''' </summary>
        Private Sub OnaddContainerOperationCompleted(ByVal arg As Object)
            If (Not (Me.addContainerCompletedEvent) Is Nothing) Then
                ' The cast relies on InvokeAsync passing InvokeCompletedEventArgs to every
                ' callback it was given.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the raw Results array, so a handler reads the
                ' ContainerTreeNode through them instead of indexing an Object array itself.
                RaiseEvent addContainerCompleted(Me, New addContainerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike addContainer, this operation sends a whole ContainerTreeNode object, which
        ''' XmlSerializer encodes under the SOAP rules selected by the RPC attribute.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addContainerTreeNode(ByVal ContainerTreeNode_1 As ContainerTreeNode) As <System.Xml.Serialization.SoapElementAttribute("result")> ContainerTreeNode
            ' The single-element array still has to be an array, because Invoke takes every
            ' argument list as Object().
            Dim results() As Object = Me.Invoke("addContainerTreeNode", New Object() {ContainerTreeNode_1})
            ' The returned node is a new object deserialized from the reply, not the instance that
            ' was passed in, so changes the server made appear only on the returned value.
            Return CType(results(0),ContainerTreeNode)
        End Function
        
        ''' <summary>
        ''' Starts addContainerTreeNode without blocking. The node is wrapped in an array here in
        ''' the same way as in the blocking call.
        ''' </summary>
        Public Function BeginaddContainerTreeNode(ByVal ContainerTreeNode_1 As ContainerTreeNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addContainerTreeNode", New Object() {ContainerTreeNode_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Pair this with the IAsyncResult from BeginaddContainerTreeNode. Passing one from another
        ''' Begin call would hand back the wrong operation's reply to this cast.
        ''' </summary>
        Public Function EndaddContainerTreeNode(ByVal asyncResult As System.IAsyncResult) As ContainerTreeNode
            ' EndInvoke rethrows a fault or transport error from the call here, and only a
            ' successful reply reaches the cast below.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContainerTreeNode)
        End Function
        
        ''' <summary>
        ''' Convenience overload that leaves userState as Nothing in the Completed event.
        ''' </summary>
        Public Overloads Sub addContainerTreeNodeAsync(ByVal ContainerTreeNode_1 As ContainerTreeNode)
            Me.addContainerTreeNodeAsync(ContainerTreeNode_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form of addContainerTreeNode. Its result arrives through
        ''' addContainerTreeNodeCompleted rather than as a return value.
        ''' </summary>
        Public Overloads Sub addContainerTreeNodeAsync(ByVal ContainerTreeNode_1 As ContainerTreeNode, ByVal userState As Object)
            ' Lazy caching of the callback, the same pattern used for every operation in this
            ' class.
            If (Me.addContainerTreeNodeOperationCompleted Is Nothing) Then
                Me.addContainerTreeNodeOperationCompleted = AddressOf Me.OnaddContainerTreeNodeOperationCompleted
            End If
            ' The operation name passed here must match the synchronous method's name, because
            ' InvokeAsync reads the SOAP attributes of that method.
            Me.InvokeAsync("addContainerTreeNode", New Object() {ContainerTreeNode_1}, Me.addContainerTreeNodeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises addContainerTreeNodeCompleted only when at least one handler is attached.
        ''' </summary>
        Private Sub OnaddContainerTreeNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.addContainerTreeNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies Results, Error, Cancelled and UserState into the typed args for
                ' addContainerTreeNodeCompleted handlers.
                RaiseEvent addContainerTreeNodeCompleted(Me, New addContainerTreeNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Declares addDesignMap as an RPC operation in the service namespace. Its three string
        ''' parameters go out as the elements String_1, String_2 and String_3.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDesignMap(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' Order matters: addDesignMap("a", "b", "c") sends "a" as String_1 and "c" as
            ' String_3, so swapping two arguments in this array swaps their meaning on the server.
            Dim results() As Object = Me.Invoke("addDesignMap", New Object() {String_1, String_2, String_3})
            ' The reply's result element is deserialized as a DesignMap and returned.
            Return CType(results(0),DesignMap)
        End Function
        
        ''' <summary>
        ''' Non-blocking form of addDesignMap. The three strings must stay in the same order as in
        ''' the blocking call.
        ''' </summary>
        Public Function BeginaddDesignMap(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDesignMap", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the reply arrives if it has not yet, and rethrows any failure of the call
        ''' from here.
        ''' </summary>
        Public Function EndaddDesignMap(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        ''' <summary>
        ''' Forwards to the userState overload with Nothing.
        ''' </summary>
        Public Overloads Sub addDesignMapAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            Me.addDesignMapAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDesignMap. The DesignMap arrives through addDesignMapCompleted.
        ''' </summary>
        Public Overloads Sub addDesignMapAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' The delegate is built once and then reused by every later addDesignMapAsync call on
            ' this instance.
            If (Me.addDesignMapOperationCompleted Is Nothing) Then
                Me.addDesignMapOperationCompleted = AddressOf Me.OnaddDesignMapOperationCompleted
            End If
            ' Returns immediately. The callback runs later on the caller's synchronization
            ' context.
            Me.InvokeAsync("addDesignMap", New Object() {String_1, String_2, String_3}, Me.addDesignMapOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addDesignMapAsync. The backing-field check skips the work when
        ''' nobody has subscribed.
        ''' </summary>
        Private Sub OnaddDesignMapOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDesignMapCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands the raw completion data to addDesignMapCompleted handlers inside typed
                ' args.
                RaiseEvent addDesignMapCompleted(Me, New addDesignMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation answers with a Boolean element named result instead of an object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDesignMapAccessEntry(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The DesignMapAccessEntry is serialized as one encoded object argument.
            Dim results() As Object = Me.Invoke("addDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1})
            ' CType on Boolean turns Nothing into False, so if results(0) were Nothing the caller
            ' would see False. A False return and an empty one therefore look the same.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Non-blocking addDesignMapAccessEntry. The entry object is serialized when the request is
        ''' sent.
        ''' </summary>
        Public Function BeginaddDesignMapAccessEntry(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The same Boolean conversion as in the blocking call applies to the value read here.
        ''' </summary>
        Public Function EndaddDesignMapAccessEntry(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addDesignMapAccessEntryAsync(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry)
            Me.addDesignMapAccessEntryAsync(DesignMapAccessEntry_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDesignMapAccessEntry. The Boolean arrives through
        ''' addDesignMapAccessEntryCompleted.
        ''' </summary>
        Public Overloads Sub addDesignMapAccessEntryAsync(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry, ByVal userState As Object)
            ' Creates and caches the completion delegate on the first asynchronous call.
            If (Me.addDesignMapAccessEntryOperationCompleted Is Nothing) Then
                Me.addDesignMapAccessEntryOperationCompleted = AddressOf Me.OnaddDesignMapAccessEntryOperationCompleted
            End If
            ' The operation name must match the synchronous method's name so that its SOAP
            ' attributes can be found.
            Me.InvokeAsync("addDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1}, Me.addDesignMapAccessEntryOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises addDesignMapAccessEntryCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnaddDesignMapAccessEntryOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDesignMapAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are carried into the typed args, so a handler should check
                ' them before it reads the Boolean.
                RaiseEvent addDesignMapAccessEntryCompleted(Me, New addDesignMapAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a DesignMapLink object and gets a Boolean back in the result element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDesignMapLink(ByVal DesignMapLink_1 As DesignMapLink) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' A failure throws from Invoke, so a False return means the server did answer.
            Dim results() As Object = Me.Invoke("addDesignMapLink", New Object() {DesignMapLink_1})
            ' If results(0) were Nothing, this cast would still yield False rather than throw.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Non-blocking addDesignMapLink. callback and asyncState go straight to BeginInvoke.
        ''' </summary>
        Public Function BeginaddDesignMapLink(ByVal DesignMapLink_1 As DesignMapLink, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDesignMapLink", New Object() {DesignMapLink_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must be given the IAsyncResult from BeginaddDesignMapLink, and rethrows that call's
        ''' failure.
        ''' </summary>
        Public Function EndaddDesignMapLink(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Convenience overload with userState Nothing.
        ''' </summary>
        Public Overloads Sub addDesignMapLinkAsync(ByVal DesignMapLink_1 As DesignMapLink)
            Me.addDesignMapLinkAsync(DesignMapLink_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDesignMapLink.
        ''' </summary>
        Public Overloads Sub addDesignMapLinkAsync(ByVal DesignMapLink_1 As DesignMapLink, ByVal userState As Object)
            ' Builds the callback delegate once, then reuses it.
            If (Me.addDesignMapLinkOperationCompleted Is Nothing) Then
                Me.addDesignMapLinkOperationCompleted = AddressOf Me.OnaddDesignMapLinkOperationCompleted
            End If
            ' Starts the call and returns at once. The result comes back through
            ' addDesignMapLinkCompleted.
            Me.InvokeAsync("addDesignMapLink", New Object() {DesignMapLink_1}, Me.addDesignMapLinkOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addDesignMapLinkAsync. It skips building args when there are no
        ''' subscribers.
        ''' </summary>
        Private Sub OnaddDesignMapLinkOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDesignMapLinkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the Boolean reply, any error, the cancel flag and the caller's userState
                ' on to the event.
                RaiseEvent addDesignMapLinkCompleted(Me, New addDesignMapLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Two strings in, Boolean out. They are sent as String_1 and String_2 in the service
        ''' namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDesignMapNode(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' addDesignMapNode("p", "q") sends "p" first and "q" second, following the array
            ' order.
            Dim results() As Object = Me.Invoke("addDesignMapNode", New Object() {String_1, String_2})
            ' The result element is converted to Boolean. As elsewhere, a value of Nothing would
            ' become False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Non-blocking addDesignMapNode.
        ''' </summary>
        Public Function BeginaddDesignMapNode(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDesignMapNode", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits if needed, then returns the Boolean or rethrows the call's failure.
        ''' </summary>
        Public Function EndaddDesignMapNode(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addDesignMapNodeAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.addDesignMapNodeAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDesignMapNode.
        ''' </summary>
        Public Overloads Sub addDesignMapNodeAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Lazy creation of the shared completion delegate for this operation.
            If (Me.addDesignMapNodeOperationCompleted Is Nothing) Then
                Me.addDesignMapNodeOperationCompleted = AddressOf Me.OnaddDesignMapNodeOperationCompleted
            End If
            ' Runs asynchronously. The Boolean arrives in addDesignMapNodeCompleted.
            Me.InvokeAsync("addDesignMapNode", New Object() {String_1, String_2}, Me.addDesignMapNodeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addDesignMapNodeAsync.
        ''' </summary>
        Private Sub OnaddDesignMapNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDesignMapNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the completion data in addDesignMapNodeCompletedEventArgs and raises the
                ' event with Me as sender.
                RaiseEvent addDesignMapNodeCompleted(Me, New addDesignMapNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a DocEditInfo object and returns the server's Boolean answer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDocEditInfo(ByVal DocEditInfo_1 As DocEditInfo) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' One object argument, still wrapped in an Object() array as Invoke requires.
            Dim results() As Object = Me.Invoke("addDocEditInfo", New Object() {DocEditInfo_1})
            ' Converts result to Boolean, so a reply value of Nothing would read as False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Non-blocking addDocEditInfo.
        ''' </summary>
        Public Function BeginaddDocEditInfo(ByVal DocEditInfo_1 As DocEditInfo, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDocEditInfo", New Object() {DocEditInfo_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns the Boolean for the matching BeginaddDocEditInfo call, or rethrows its failure.
        ''' </summary>
        Public Function EndaddDocEditInfo(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addDocEditInfoAsync(ByVal DocEditInfo_1 As DocEditInfo)
            Me.addDocEditInfoAsync(DocEditInfo_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDocEditInfo.
        ''' </summary>
        Public Overloads Sub addDocEditInfoAsync(ByVal DocEditInfo_1 As DocEditInfo, ByVal userState As Object)
            ' The delegate is stored on first use so that repeated calls do not allocate new ones.
            If (Me.addDocEditInfoOperationCompleted Is Nothing) Then
                Me.addDocEditInfoOperationCompleted = AddressOf Me.OnaddDocEditInfoOperationCompleted
            End If
            ' Returns at once. The outcome is reported through addDocEditInfoCompleted.
            Me.InvokeAsync("addDocEditInfo", New Object() {DocEditInfo_1}, Me.addDocEditInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addDocEditInfoAsync.
        ''' </summary>
        Private Sub OnaddDocEditInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDocEditInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises addDocEditInfoCompleted with the typed args.
                RaiseEvent addDocEditInfoCompleted(Me, New addDocEditInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Document and returns a Document read from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDocument(ByVal Document_1 As Document) As <System.Xml.Serialization.SoapElementAttribute("result")> Document
            ' The argument is serialized into the request, and a fault from the server surfaces as
            ' an exception here.
            Dim results() As Object = Me.Invoke("addDocument", New Object() {Document_1})
            ' The Document returned is a fresh object built from the reply, separate from
            ' Document_1, so server-side changes are visible only on this value.
            Return CType(results(0),Document)
        End Function
        
        ''' <summary>
        ''' Non-blocking addDocument.
        ''' </summary>
        Public Function BeginaddDocument(ByVal Document_1 As Document, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDocument", New Object() {Document_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Ends the call begun by BeginaddDocument and returns its deserialized Document.
        ''' </summary>
        Public Function EndaddDocument(ByVal asyncResult As System.IAsyncResult) As Document
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Document)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addDocumentAsync(ByVal Document_1 As Document)
            Me.addDocumentAsync(Document_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDocument.
        ''' </summary>
        Public Overloads Sub addDocumentAsync(ByVal Document_1 As Document, ByVal userState As Object)
            ' Caches the completion delegate after its first creation.
            If (Me.addDocumentOperationCompleted Is Nothing) Then
                Me.addDocumentOperationCompleted = AddressOf Me.OnaddDocumentOperationCompleted
            End If
            ' The Document reply is delivered through addDocumentCompleted.
            Me.InvokeAsync("addDocument", New Object() {Document_1}, Me.addDocumentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addDocumentAsync.
        ''' </summary>
        Private Sub OnaddDocumentOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps Results, Error, Cancelled and UserState for addDocumentCompleted handlers.
                RaiseEvent addDocumentCompleted(Me, New addDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes a Document and a DocumentAttribute and returns a Document. The two objects are
        ''' sent as the elements Document_1 and DocumentAttribute_2.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addDocumentAttribute(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute) As <System.Xml.Serialization.SoapElementAttribute("result")> Document
            ' The Document must come first and the attribute second in the array, matching the
            ' parameter order.
            Dim results() As Object = Me.Invoke("addDocumentAttribute", New Object() {Document_1, DocumentAttribute_2})
            ' Returns the Document from the reply as a new object, not the Document_1 that was
            ' passed in.
            Return CType(results(0),Document)
        End Function
        
        ''' <summary>
        ''' Non-blocking addDocumentAttribute, using the same two-element argument order.
        ''' </summary>
        Public Function BeginaddDocumentAttribute(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addDocumentAttribute", New Object() {Document_1, DocumentAttribute_2}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns the Document for the matching Begin call, or rethrows its failure.
        ''' </summary>
        Public Function EndaddDocumentAttribute(ByVal asyncResult As System.IAsyncResult) As Document
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Document)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addDocumentAttributeAsync(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute)
            Me.addDocumentAttributeAsync(Document_1, DocumentAttribute_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addDocumentAttribute.
        ''' </summary>
        Public Overloads Sub addDocumentAttributeAsync(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute, ByVal userState As Object)
            ' Lazily creates and stores the completion delegate.
            If (Me.addDocumentAttributeOperationCompleted Is Nothing) Then
                Me.addDocumentAttributeOperationCompleted = AddressOf Me.OnaddDocumentAttributeOperationCompleted
            End If
            ' Both objects are serialized when InvokeAsync sends the request. Until then they are
            ' held by reference, so changing them before that point may change what is sent.
            Me.InvokeAsync("addDocumentAttribute", New Object() {Document_1, DocumentAttribute_2}, Me.addDocumentAttributeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addDocumentAttributeAsync.
        ''' </summary>
        Private Sub OnaddDocumentAttributeOperationCompleted(ByVal arg As Object)
            If (Not (Me.addDocumentAttributeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises addDocumentAttributeCompleted with the wrapped completion data.
                RaiseEvent addDocumentAttributeCompleted(Me, New addDocumentAttributeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one string as String_1 and gets a Boolean back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addGroup(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Even a single string goes in an Object() array.
            Dim results() As Object = Me.Invoke("addGroup", New Object() {String_1})
            ' A value of Nothing in results(0) would be converted to False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Non-blocking addGroup.
        ''' </summary>
        Public Function BeginaddGroup(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addGroup", New Object() {String_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns the Boolean for BeginaddGroup's call, or rethrows its failure.
        ''' </summary>
        Public Function EndaddGroup(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addGroupAsync(ByVal String_1 As String)
            Me.addGroupAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addGroup.
        ''' </summary>
        Public Overloads Sub addGroupAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Stores the delegate the first time, so later calls share it.
            If (Me.addGroupOperationCompleted Is Nothing) Then
                Me.addGroupOperationCompleted = AddressOf Me.OnaddGroupOperationCompleted
            End If
            ' Returns at once. The Boolean is delivered in addGroupCompleted.
            Me.InvokeAsync("addGroup", New Object() {String_1}, Me.addGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addGroupAsync.
        ''' </summary>
        Private Sub OnaddGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.addGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises addGroupCompleted with Me as sender.
                RaiseEvent addGroupCompleted(Me, New addGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Three strings in, Boolean out, sent in the order String_1, String_2, String_3.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addKeywordAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The argument positions decide which element each string fills on the server side.
            Dim results() As Object = Me.Invoke("addKeywordAction", New Object() {String_1, String_2, String_3})
            ' The Boolean conversion treats a value of Nothing as False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Non-blocking addKeywordAction. The strings must stay in the blocking call's order.
        ''' </summary>
        Public Function BeginaddKeywordAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addKeywordAction", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Ends the matching BeginaddKeywordAction call.
        ''' </summary>
        Public Function EndaddKeywordAction(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addKeywordActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            Me.addKeywordActionAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addKeywordAction.
        ''' </summary>
        Public Overloads Sub addKeywordActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' Caches the completion delegate after its first use.
            If (Me.addKeywordActionOperationCompleted Is Nothing) Then
                Me.addKeywordActionOperationCompleted = AddressOf Me.OnaddKeywordActionOperationCompleted
            End If
            ' The outcome arrives through addKeywordActionCompleted.
            Me.InvokeAsync("addKeywordAction", New Object() {String_1, String_2, String_3}, Me.addKeywordActionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addKeywordActionAsync.
        ''' </summary>
        Private Sub OnaddKeywordActionOperationCompleted(ByVal arg As Object)
            If (Not (Me.addKeywordActionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises addKeywordActionCompleted with the typed args.
                RaiseEvent addKeywordActionCompleted(Me, New addKeywordActionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a KnowledgeStore object and returns the KnowledgeStore read from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore) As <System.Xml.Serialization.SoapElementAttribute("result")> KnowledgeStore
            ' The object is encoded as the single RPC argument KnowledgeStore_1.
            Dim results() As Object = Me.Invoke("addKnowledgeStore", New Object() {KnowledgeStore_1})
            ' The returned KnowledgeStore is a deserialized copy from the reply, not
            ' KnowledgeStore_1.
            Return CType(results(0),KnowledgeStore)
        End Function
        
        ''' <summary>
        ''' Non-blocking addKnowledgeStore.
        ''' </summary>
        Public Function BeginaddKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addKnowledgeStore", New Object() {KnowledgeStore_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Ends the matching Begin call and casts its result.
        ''' </summary>
        Public Function EndaddKnowledgeStore(ByVal asyncResult As System.IAsyncResult) As KnowledgeStore
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),KnowledgeStore)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore)
            Me.addKnowledgeStoreAsync(KnowledgeStore_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addKnowledgeStore.
        ''' </summary>
        Public Overloads Sub addKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal userState As Object)
            ' Creates the delegate once and reuses it afterwards.
            If (Me.addKnowledgeStoreOperationCompleted Is Nothing) Then
                Me.addKnowledgeStoreOperationCompleted = AddressOf Me.OnaddKnowledgeStoreOperationCompleted
            End If
            ' The reply is delivered through addKnowledgeStoreCompleted.
            Me.InvokeAsync("addKnowledgeStore", New Object() {KnowledgeStore_1}, Me.addKnowledgeStoreOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addKnowledgeStoreAsync.
        ''' </summary>
        Private Sub OnaddKnowledgeStoreOperationCompleted(ByVal arg As Object)
            If (Not (Me.addKnowledgeStoreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises addKnowledgeStoreCompleted with the typed args.
                RaiseEvent addKnowledgeStoreCompleted(Me, New addKnowledgeStoreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a LegacyObjectType object and returns one parsed from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addLegacyObjectType(ByVal LegacyObjectType_1 As LegacyObjectType) As <System.Xml.Serialization.SoapElementAttribute("result")> LegacyObjectType
            ' Wraps the single object argument in the Object() array that Invoke expects.
            Dim results() As Object = Me.Invoke("addLegacyObjectType", New Object() {LegacyObjectType_1})
            ' The result is a new object built from the reply.
            Return CType(results(0),LegacyObjectType)
        End Function
        
        ''' <summary>
        ''' Non-blocking addLegacyObjectType.
        ''' </summary>
        Public Function BeginaddLegacyObjectType(ByVal LegacyObjectType_1 As LegacyObjectType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addLegacyObjectType", New Object() {LegacyObjectType_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Ends the matching Begin call and returns its LegacyObjectType.
        ''' </summary>
        Public Function EndaddLegacyObjectType(ByVal asyncResult As System.IAsyncResult) As LegacyObjectType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),LegacyObjectType)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub addLegacyObjectTypeAsync(ByVal LegacyObjectType_1 As LegacyObjectType)
            Me.addLegacyObjectTypeAsync(LegacyObjectType_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based addLegacyObjectType.
        ''' </summary>
        Public Overloads Sub addLegacyObjectTypeAsync(ByVal LegacyObjectType_1 As LegacyObjectType, ByVal userState As Object)
            ' Lazy creation of the cached completion delegate.
            If (Me.addLegacyObjectTypeOperationCompleted Is Nothing) Then
                Me.addLegacyObjectTypeOperationCompleted = AddressOf Me.OnaddLegacyObjectTypeOperationCompleted
            End If
            ' The reply arrives through addLegacyObjectTypeCompleted.
            Me.InvokeAsync("addLegacyObjectType", New Object() {LegacyObjectType_1}, Me.addLegacyObjectTypeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for addLegacyObjectTypeAsync.
        ''' </summary>
        Private Sub OnaddLegacyObjectTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.addLegacyObjectTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises addLegacyObjectTypeCompleted with the wrapped results.
                RaiseEvent addLegacyObjectTypeCompleted(Me, New addLegacyObjectTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Three strings in, one LinkAction out, sent as String_1 to String_3 in the service
        ''' namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addLinkAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkAction
            ' addLinkAction("a", "b", "c") sends the strings in exactly this array order.
            Dim results() As Object = Me.Invoke("addLinkAction", New Object() {String_1, String_2, String_3})
            ' The result element is deserialized into a LinkAction.
            Return CType(results(0),LinkAction)
        End Function
        
        ''' <summary>
        ''' Non-blocking addLinkAction. The three strings keep the blocking call's order.
        ''' </summary>
        Public Function BeginaddLinkAction(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addLinkAction", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must receive the IAsyncResult from BeginaddLinkAction. It waits for the reply if needed.
        ''' </summary>
        Public Function EndaddLinkAction(ByVal asyncResult As System.IAsyncResult) As LinkAction
            ' Any failure of the call is rethrown here, before the cast below runs.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),LinkAction)
        End Function
        
    End Class
    
End Namespace
