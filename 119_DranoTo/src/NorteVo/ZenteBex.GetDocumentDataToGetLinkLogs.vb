' Client-side proxy calls for a remote SOAP service, each sent through the SoapHttpClientProtocol
' base class as an RPC-style message in the "com.evsator.server:ZenteBex" namespace. Most
' operations come in three forms: a blocking method built on Invoke, a Begin/End pair built on the
' IAsyncResult pattern, and Async overloads that report back through a Completed event. The Async
' forms share per-operation OperationCompleted delegate fields, which are created on first use and
' then reused. The Completed handlers turn the base class's InvokeCompletedEventArgs into an
' operation-specific event argument type. An End method must be given the IAsyncResult returned by
' the Begin method for the same operation.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
Partial Public Class ZenteBex
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Starts the call without blocking and passes userState back in the completed event args, so a
    ''' caller running overlapping calls can tell which call finished.
    ''' </summary>
    Public Overloads Sub getDocumentAttributeTypesAsync(ByVal userState As Object)
        ' The callback delegate is created only on the first async call and is then kept in the
        ' field, so later calls reuse the same instance.
        If (Me.getDocumentAttributeTypesOperationCompleted Is Nothing) Then
            Me.getDocumentAttributeTypesOperationCompleted = AddressOf Me.OngetDocumentAttributeTypesOperationCompleted
        End If
        ' New Object(-1) {} is a zero-length array because its upper bound is -1, so the request
        ' carries no parameters.
        Me.InvokeAsync("getDocumentAttributeTypes", New Object(-1) {}, Me.getDocumentAttributeTypesOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' InvokeAsync calls this when the call ends, whether it succeeded, failed or was cancelled.
    ''' </summary>
    Private Sub OngetDocumentAttributeTypesOperationCompleted(ByVal arg As Object)
        ' The event's backing delegate is Nothing while no handler is attached, and in that case
        ' the outcome is dropped without notice.
        If (Not (Me.getDocumentAttributeTypesCompletedEvent) Is Nothing) Then
            ' The base class always hands an InvokeCompletedEventArgs to this callback, so the
            ' cast holds for callbacks wired through InvokeAsync.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState pass through unchanged, so handlers must
            ' check Error and Cancelled before they read any result.
            RaiseEvent getDocumentAttributeTypesCompleted(Me, New getDocumentAttributeTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' The empty first argument sends an empty SOAPAction. The return value travels as an element
    ''' named "result" in the response namespace.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getDocumentData(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DocumentDataResponse
        ' Invoke sends the request and blocks until the reply is parsed. A SOAP fault or transport
        ' failure comes back as an exception, not as a return value.
        Dim results() As Object = Me.Invoke("getDocumentData", New Object() {String_1})
        ' Element 0 of the results array holds the return value. If the server sends a different
        ' type, CType throws InvalidCastException. If it sends nil, the method returns Nothing.
        Return CType(results(0),DocumentDataResponse)
    End Function
    
    ''' <summary>
    ''' Returns at once. The callback, if given, runs when the reply arrives, and asyncState comes
    ''' back in the IAsyncResult.
    ''' </summary>
    Public Function BegingetDocumentData(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getDocumentData", New Object() {String_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks until the call started by BegingetDocumentData finishes, and rethrows here any error
    ''' the call raised.
    ''' </summary>
    Public Function EndgetDocumentData(ByVal asyncResult As System.IAsyncResult) As DocumentDataResponse
        ' The results array is read the same way as in the blocking form, so both forms return the
        ' same type for the same reply.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DocumentDataResponse)
    End Function
    
    ''' <summary>
    ''' Passing Nothing as userState gives the caller no way to tell apart overlapping calls of this
    ''' operation in the completed event.
    ''' </summary>
    Public Overloads Sub getDocumentDataAsync(ByVal String_1 As String)
        Me.getDocumentDataAsync(String_1, Nothing)
    End Sub
    
    ''' <summary>
    ''' The single string argument goes out in the same position as in the blocking form, so both
    ''' forms send the same request.
    ''' </summary>
    Public Overloads Sub getDocumentDataAsync(ByVal String_1 As String, ByVal userState As Object)
        ' A lazy check like the one in the other async methods, so at most one delegate is stored
        ' for getDocumentData completions.
        If (Me.getDocumentDataOperationCompleted Is Nothing) Then
            Me.getDocumentDataOperationCompleted = AddressOf Me.OngetDocumentDataOperationCompleted
        End If
        ' The base class can cancel the pending call through CancelAsync with this same userState,
        ' and the event then reports Cancelled.
        Me.InvokeAsync("getDocumentData", New Object() {String_1}, Me.getDocumentDataOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises getDocumentDataCompleted only when a handler is attached, and wraps the outcome in
    ''' getDocumentDataCompletedEventArgs.
    ''' </summary>
    Private Sub OngetDocumentDataOperationCompleted(ByVal arg As Object)
        If (Not (Me.getDocumentDataCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getDocumentDataCompleted(Me, New getDocumentDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends a whole Document object as the sole parameter, so the object is serialized with SOAP
    ''' encoding rather than passed as an identifier string.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getDocumentHistory(ByVal Document_1 As Document) As <System.Xml.Serialization.SoapElementAttribute("result")> DocumentRevision()
        Dim results() As Object = Me.Invoke("getDocumentHistory", New Object() {Document_1})
        ' The reply is an array of DocumentRevision. Code that reads it must handle a returned
        ' Nothing as well as a zero-length array.
        Return CType(results(0),DocumentRevision())
    End Function
    
    ''' <summary>
    ''' The Document argument is packed into the request at the moment of this call, so later
    ''' changes to the object do not affect the call already started.
    ''' </summary>
    Public Function BegingetDocumentHistory(ByVal Document_1 As Document, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getDocumentHistory", New Object() {Document_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' The same cast to DocumentRevision() as in the blocking form.
    ''' </summary>
    Public Function EndgetDocumentHistory(ByVal asyncResult As System.IAsyncResult) As DocumentRevision()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DocumentRevision())
    End Function
    
    ''' <summary>
    ''' A convenience overload that forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getDocumentHistoryAsync(ByVal Document_1 As Document)
        Me.getDocumentHistoryAsync(Document_1, Nothing)
    End Sub
    
    ''' <summary>
    ''' Same request shape as getDocumentHistory: a one-element argument array holding the Document.
    ''' </summary>
    Public Overloads Sub getDocumentHistoryAsync(ByVal Document_1 As Document, ByVal userState As Object)
        If (Me.getDocumentHistoryOperationCompleted Is Nothing) Then
            Me.getDocumentHistoryOperationCompleted = AddressOf Me.OngetDocumentHistoryOperationCompleted
        End If
        Me.InvokeAsync("getDocumentHistory", New Object() {Document_1}, Me.getDocumentHistoryOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises getDocumentHistoryCompleted with the base class's outcome, or does nothing if no
    ''' handler is attached.
    ''' </summary>
    Private Sub OngetDocumentHistoryOperationCompleted(ByVal arg As Object)
        If (Not (Me.getDocumentHistoryCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getDocumentHistoryCompleted(Me, New getDocumentHistoryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes one string and returns a Document array parsed from the "result" element.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getDocuments(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Document()
        Dim results() As Object = Me.Invoke("getDocuments", New Object() {String_1})
        ' A reply holding some other array type makes this cast throw.
        Return CType(results(0),Document())
    End Function
    
    ''' <summary>
    ''' Pair each call with EndgetDocuments on the returned IAsyncResult to collect the array and
    ''' any error.
    ''' </summary>
    Public Function BegingetDocuments(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getDocuments", New Object() {String_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks the calling thread if the call has not yet finished.
    ''' </summary>
    Public Function EndgetDocuments(ByVal asyncResult As System.IAsyncResult) As Document()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Document())
    End Function
    
    Public Overloads Sub getDocumentsAsync(ByVal String_1 As String)
        Me.getDocumentsAsync(String_1, Nothing)
    End Sub
    
    ''' <summary>
    ''' Lazily binds OngetDocumentsOperationCompleted before the call starts, because InvokeAsync
    ''' needs the delegate up front.
    ''' </summary>
    Public Overloads Sub getDocumentsAsync(ByVal String_1 As String, ByVal userState As Object)
        If (Me.getDocumentsOperationCompleted Is Nothing) Then
            Me.getDocumentsOperationCompleted = AddressOf Me.OngetDocumentsOperationCompleted
        End If
        Me.InvokeAsync("getDocuments", New Object() {String_1}, Me.getDocumentsOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the outcome to getDocumentsCompleted handlers, if there are any.
    ''' </summary>
    Private Sub OngetDocumentsOperationCompleted(ByVal arg As Object)
        If (Not (Me.getDocumentsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getDocumentsCompleted(Me, New getDocumentsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' A call with no parameters. The reply is a plain string array under the "result" element.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getGroups() As <System.Xml.Serialization.SoapElementAttribute("result")> String()
        ' The empty argument array must stay empty: the RPC request is built from this array, and
        ' an extra element would send an extra parameter.
        Dim results() As Object = Me.Invoke("getGroups", New Object(-1) {})
        Return CType(results(0),String())
    End Function
    
    ''' <summary>
    ''' The no-parameter Begin form, so only the callback and the state object are passed.
    ''' </summary>
    Public Function BegingetGroups(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getGroups", New Object(-1) {}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns element 0 cast to String(), the same as the blocking getGroups.
    ''' </summary>
    Public Function EndgetGroups(ByVal asyncResult As System.IAsyncResult) As String()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String())
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getGroupsAsync()
        Me.getGroupsAsync(Nothing)
    End Sub
    
    ''' <summary>
    ''' Creates the completion delegate once, then starts the call with an empty argument array.
    ''' </summary>
    Public Overloads Sub getGroupsAsync(ByVal userState As Object)
        If (Me.getGroupsOperationCompleted Is Nothing) Then
            Me.getGroupsOperationCompleted = AddressOf Me.OngetGroupsOperationCompleted
        End If
        Me.InvokeAsync("getGroups", New Object(-1) {}, Me.getGroupsOperationCompleted, userState)
    End Sub
    
    Private Sub OngetGroupsOperationCompleted(ByVal arg As Object)
        If (Not (Me.getGroupsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getGroupsCompleted(Me, New getGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Returns a value of type hashtable, deserialized from the "result" element of the reply.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getHash() As <System.Xml.Serialization.SoapElementAttribute("result")> hashtable
        Dim results() As Object = Me.Invoke("getHash", New Object(-1) {})
        ' The cast goes to the type named hashtable as it appears in this class's signatures.
        Return CType(results(0),hashtable)
    End Function
    
    Public Function BegingetHash(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getHash", New Object(-1) {}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Ends the call started by BegingetHash and casts element 0 the same way.
    ''' </summary>
    Public Function EndgetHash(ByVal asyncResult As System.IAsyncResult) As hashtable
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),hashtable)
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getHashAsync()
        Me.getHashAsync(Nothing)
    End Sub
    
    ''' <summary>
    ''' Lazily stores OngetHashOperationCompleted, then starts the call with no parameters.
    ''' </summary>
    Public Overloads Sub getHashAsync(ByVal userState As Object)
        If (Me.getHashOperationCompleted Is Nothing) Then
            Me.getHashOperationCompleted = AddressOf Me.OngetHashOperationCompleted
        End If
        Me.InvokeAsync("getHash", New Object(-1) {}, Me.getHashOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the outcome to getHashCompleted handlers, if there are any.
    ''' </summary>
    Private Sub OngetHashOperationCompleted(ByVal arg As Object)
        If (Not (Me.getHashCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getHashCompleted(Me, New getHashCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes no parameters and returns a KnowledgeStore array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getKnowledgeStores() As <System.Xml.Serialization.SoapElementAttribute("result")> KnowledgeStore()
        Dim results() As Object = Me.Invoke("getKnowledgeStores", New Object(-1) {})
        ' A nil reply gives Nothing rather than an empty array, so callers that loop over the
        ' result need a Nothing check.
        Return CType(results(0),KnowledgeStore())
    End Function
    
    ''' <summary>
    ''' Starts getKnowledgeStores without blocking, with an empty argument array.
    ''' </summary>
    Public Function BegingetKnowledgeStores(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getKnowledgeStores", New Object(-1) {}, callback, asyncState)
    End Function
    
    Public Function EndgetKnowledgeStores(ByVal asyncResult As System.IAsyncResult) As KnowledgeStore()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),KnowledgeStore())
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getKnowledgeStoresAsync()
        Me.getKnowledgeStoresAsync(Nothing)
    End Sub
    
    Public Overloads Sub getKnowledgeStoresAsync(ByVal userState As Object)
        If (Me.getKnowledgeStoresOperationCompleted Is Nothing) Then
            Me.getKnowledgeStoresOperationCompleted = AddressOf Me.OngetKnowledgeStoresOperationCompleted
        End If
        ' Reuses the delegate stored in getKnowledgeStoresOperationCompleted for every call after
        ' the first.
        Me.InvokeAsync("getKnowledgeStores", New Object(-1) {}, Me.getKnowledgeStoresOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises getKnowledgeStoresCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OngetKnowledgeStoresOperationCompleted(ByVal arg As Object)
        If (Not (Me.getKnowledgeStoresCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getKnowledgeStoresCompleted(Me, New getKnowledgeStoresCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes two strings that are sent as positional RPC parameters, so their order must match what
    ''' the service expects.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLatestDesignMap(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
        ' For example, the call getLatestDesignMap("a", "b") builds a two-element array {"a",
        ' "b"}, and the request carries String_1 first and String_2 second.
        Dim results() As Object = Me.Invoke("getLatestDesignMap", New Object() {String_1, String_2})
        Return CType(results(0),DesignMap)
    End Function
    
    ''' <summary>
    ''' Same two-argument array as the blocking form, followed by the callback and the state object.
    ''' </summary>
    Public Function BegingetLatestDesignMap(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLatestDesignMap", New Object() {String_1, String_2}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns a single DesignMap from element 0 of the results.
    ''' </summary>
    Public Function EndgetLatestDesignMap(ByVal asyncResult As System.IAsyncResult) As DesignMap
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DesignMap)
    End Function
    
    ''' <summary>
    ''' Forwards both strings, with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLatestDesignMapAsync(ByVal String_1 As String, ByVal String_2 As String)
        Me.getLatestDesignMapAsync(String_1, String_2, Nothing)
    End Sub
    
    ''' <summary>
    ''' The three-argument overload, where the shared delegate is bound and the call is started.
    ''' </summary>
    Public Overloads Sub getLatestDesignMapAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
        If (Me.getLatestDesignMapOperationCompleted Is Nothing) Then
            Me.getLatestDesignMapOperationCompleted = AddressOf Me.OngetLatestDesignMapOperationCompleted
        End If
        Me.InvokeAsync("getLatestDesignMap", New Object() {String_1, String_2}, Me.getLatestDesignMapOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Wraps the outcome in getLatestDesignMapCompletedEventArgs for any attached handlers.
    ''' </summary>
    Private Sub OngetLatestDesignMapOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLatestDesignMapCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLatestDesignMapCompleted(Me, New getLatestDesignMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' The string array is wrapped as a single element of the argument array, so the service
    ''' receives one array parameter, not one parameter per string.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLatestNodes(ByVal arrayOfString_1() As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode()
        ' For example, a three-string input gives New Object() {arrayOfString_1}, which has length
        ' 1, not 3.
        Dim results() As Object = Me.Invoke("getLatestNodes", New Object() {arrayOfString_1})
        Return CType(results(0),DesignMapNode())
    End Function
    
    ''' <summary>
    ''' The same single-element wrapping as the blocking form.
    ''' </summary>
    Public Function BegingetLatestNodes(ByVal arrayOfString_1() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLatestNodes", New Object() {arrayOfString_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Casts element 0 to DesignMapNode() once the call has completed.
    ''' </summary>
    Public Function EndgetLatestNodes(ByVal asyncResult As System.IAsyncResult) As DesignMapNode()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DesignMapNode())
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLatestNodesAsync(ByVal arrayOfString_1() As String)
        Me.getLatestNodesAsync(arrayOfString_1, Nothing)
    End Sub
    
    Public Overloads Sub getLatestNodesAsync(ByVal arrayOfString_1() As String, ByVal userState As Object)
        If (Me.getLatestNodesOperationCompleted Is Nothing) Then
            Me.getLatestNodesOperationCompleted = AddressOf Me.OngetLatestNodesOperationCompleted
        End If
        ' Starts the call with the wrapped string array and the stored completion delegate.
        Me.InvokeAsync("getLatestNodes", New Object() {arrayOfString_1}, Me.getLatestNodesOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the outcome to getLatestNodesCompleted handlers, if there are any.
    ''' </summary>
    Private Sub OngetLatestNodesOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLatestNodesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLatestNodesCompleted(Me, New getLatestNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Looks up one LegacyObject from a single string argument.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLegacyObject(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LegacyObject
        Dim results() As Object = Me.Invoke("getLegacyObject", New Object() {String_1})
        ' Returns Nothing when the reply's "result" element is nil.
        Return CType(results(0),LegacyObject)
    End Function
    
    Public Function BegingetLegacyObject(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLegacyObject", New Object() {String_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Rethrows any failure of the call started by BegingetLegacyObject.
    ''' </summary>
    Public Function EndgetLegacyObject(ByVal asyncResult As System.IAsyncResult) As LegacyObject
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LegacyObject)
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLegacyObjectAsync(ByVal String_1 As String)
        Me.getLegacyObjectAsync(String_1, Nothing)
    End Sub
    
    ''' <summary>
    ''' Binds the completion delegate once, then starts the call with one string.
    ''' </summary>
    Public Overloads Sub getLegacyObjectAsync(ByVal String_1 As String, ByVal userState As Object)
        If (Me.getLegacyObjectOperationCompleted Is Nothing) Then
            Me.getLegacyObjectOperationCompleted = AddressOf Me.OngetLegacyObjectOperationCompleted
        End If
        Me.InvokeAsync("getLegacyObject", New Object() {String_1}, Me.getLegacyObjectOperationCompleted, userState)
    End Sub
    
    Private Sub OngetLegacyObjectOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLegacyObjectCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLegacyObjectCompleted(Me, New getLegacyObjectCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' A two-string variant of getLegacyObject that returns the same LegacyObject type.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLegacyObjectByName(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LegacyObject
        ' The two strings are sent in declared order, String_1 first and String_2 second.
        Dim results() As Object = Me.Invoke("getLegacyObjectByName", New Object() {String_1, String_2})
        Return CType(results(0),LegacyObject)
    End Function
    
    ''' <summary>
    ''' Must be matched by EndgetLegacyObjectByName on the returned IAsyncResult.
    ''' </summary>
    Public Function BegingetLegacyObjectByName(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLegacyObjectByName", New Object() {String_1, String_2}, callback, asyncState)
    End Function
    
    Public Function EndgetLegacyObjectByName(ByVal asyncResult As System.IAsyncResult) As LegacyObject
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LegacyObject)
    End Function
    
    ''' <summary>
    ''' Forwards both strings, with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLegacyObjectByNameAsync(ByVal String_1 As String, ByVal String_2 As String)
        Me.getLegacyObjectByNameAsync(String_1, String_2, Nothing)
    End Sub
    
    ''' <summary>
    ''' Shares the pattern of the other async methods: create the delegate once, then call
    ''' InvokeAsync with the two-element array.
    ''' </summary>
    Public Overloads Sub getLegacyObjectByNameAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
        If (Me.getLegacyObjectByNameOperationCompleted Is Nothing) Then
            Me.getLegacyObjectByNameOperationCompleted = AddressOf Me.OngetLegacyObjectByNameOperationCompleted
        End If
        Me.InvokeAsync("getLegacyObjectByName", New Object() {String_1, String_2}, Me.getLegacyObjectByNameOperationCompleted, userState)
    End Sub
    
    Private Sub OngetLegacyObjectByNameOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLegacyObjectByNameCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLegacyObjectByNameCompleted(Me, New getLegacyObjectByNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Returns one LegacyObjectType for a single string argument.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLegacyObjectType(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LegacyObjectType
        Dim results() As Object = Me.Invoke("getLegacyObjectType", New Object() {String_1})
        ' A mismatched reply type makes this cast throw instead of returning Nothing.
        Return CType(results(0),LegacyObjectType)
    End Function
    
    Public Function BegingetLegacyObjectType(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLegacyObjectType", New Object() {String_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Ends the call and casts element 0 to LegacyObjectType.
    ''' </summary>
    Public Function EndgetLegacyObjectType(ByVal asyncResult As System.IAsyncResult) As LegacyObjectType
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LegacyObjectType)
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLegacyObjectTypeAsync(ByVal String_1 As String)
        Me.getLegacyObjectTypeAsync(String_1, Nothing)
    End Sub
    
    Public Overloads Sub getLegacyObjectTypeAsync(ByVal String_1 As String, ByVal userState As Object)
        If (Me.getLegacyObjectTypeOperationCompleted Is Nothing) Then
            Me.getLegacyObjectTypeOperationCompleted = AddressOf Me.OngetLegacyObjectTypeOperationCompleted
        End If
        ' Starts the call with the stored completion delegate.
        Me.InvokeAsync("getLegacyObjectType", New Object() {String_1}, Me.getLegacyObjectTypeOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises getLegacyObjectTypeCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OngetLegacyObjectTypeOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLegacyObjectTypeCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLegacyObjectTypeCompleted(Me, New getLegacyObjectTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' A no-parameter call that returns an array of LegacyObjectType.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLegacyObjectTypes() As <System.Xml.Serialization.SoapElementAttribute("result")> LegacyObjectType()
        ' Sends a zero-length argument array, so the request has no parameters.
        Dim results() As Object = Me.Invoke("getLegacyObjectTypes", New Object(-1) {})
        Return CType(results(0),LegacyObjectType())
    End Function
    
    ''' <summary>
    ''' Starts getLegacyObjectTypes with only the callback and the state object.
    ''' </summary>
    Public Function BegingetLegacyObjectTypes(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLegacyObjectTypes", New Object(-1) {}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Casts element 0 to LegacyObjectType() when the call has finished.
    ''' </summary>
    Public Function EndgetLegacyObjectTypes(ByVal asyncResult As System.IAsyncResult) As LegacyObjectType()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LegacyObjectType())
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLegacyObjectTypesAsync()
        Me.getLegacyObjectTypesAsync(Nothing)
    End Sub
    
    ''' <summary>
    ''' Lazily stores OngetLegacyObjectTypesOperationCompleted, then starts the call.
    ''' </summary>
    Public Overloads Sub getLegacyObjectTypesAsync(ByVal userState As Object)
        If (Me.getLegacyObjectTypesOperationCompleted Is Nothing) Then
            Me.getLegacyObjectTypesOperationCompleted = AddressOf Me.OngetLegacyObjectTypesOperationCompleted
        End If
        Me.InvokeAsync("getLegacyObjectTypes", New Object(-1) {}, Me.getLegacyObjectTypesOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the outcome to getLegacyObjectTypesCompleted handlers, if there are any.
    ''' </summary>
    Private Sub OngetLegacyObjectTypesOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLegacyObjectTypesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLegacyObjectTypesCompleted(Me, New getLegacyObjectTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes one string and returns a LegacyObject array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLegacyObjectsForDocument(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LegacyObject()
        Dim results() As Object = Me.Invoke("getLegacyObjectsForDocument", New Object() {String_1})
        ' A nil reply gives Nothing rather than an empty array.
        Return CType(results(0),LegacyObject())
    End Function
    
    ''' <summary>
    ''' Starts the call without blocking, with one string parameter.
    ''' </summary>
    Public Function BegingetLegacyObjectsForDocument(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLegacyObjectsForDocument", New Object() {String_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Blocks until the matching Begin call completes, then casts the array.
    ''' </summary>
    Public Function EndgetLegacyObjectsForDocument(ByVal asyncResult As System.IAsyncResult) As LegacyObject()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LegacyObject())
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLegacyObjectsForDocumentAsync(ByVal String_1 As String)
        Me.getLegacyObjectsForDocumentAsync(String_1, Nothing)
    End Sub
    
    ''' <summary>
    ''' Creates the completion delegate once, then starts the call.
    ''' </summary>
    Public Overloads Sub getLegacyObjectsForDocumentAsync(ByVal String_1 As String, ByVal userState As Object)
        If (Me.getLegacyObjectsForDocumentOperationCompleted Is Nothing) Then
            Me.getLegacyObjectsForDocumentOperationCompleted = AddressOf Me.OngetLegacyObjectsForDocumentOperationCompleted
        End If
        Me.InvokeAsync("getLegacyObjectsForDocument", New Object() {String_1}, Me.getLegacyObjectsForDocumentOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises getLegacyObjectsForDocumentCompleted when a handler is attached.
    ''' </summary>
    Private Sub OngetLegacyObjectsForDocumentOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLegacyObjectsForDocumentCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLegacyObjectsForDocumentCompleted(Me, New getLegacyObjectsForDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes one string and returns a LinkLog array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLinkLogForNode(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkLog()
        ' Sends a one-element argument array holding String_1.
        Dim results() As Object = Me.Invoke("getLinkLogForNode", New Object() {String_1})
        Return CType(results(0),LinkLog())
    End Function
    
    ''' <summary>
    ''' Starts getLinkLogForNode without blocking.
    ''' </summary>
    Public Function BegingetLinkLogForNode(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLinkLogForNode", New Object() {String_1}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Casts element 0 to LinkLog() after the call completes, and rethrows any error.
    ''' </summary>
    Public Function EndgetLinkLogForNode(ByVal asyncResult As System.IAsyncResult) As LinkLog()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LinkLog())
    End Function
    
    ''' <summary>
    ''' Forwards with a Nothing userState.
    ''' </summary>
    Public Overloads Sub getLinkLogForNodeAsync(ByVal String_1 As String)
        Me.getLinkLogForNodeAsync(String_1, Nothing)
    End Sub
    
    ''' <summary>
    ''' Binds OngetLinkLogForNodeOperationCompleted on the first call, then starts the request.
    ''' </summary>
    Public Overloads Sub getLinkLogForNodeAsync(ByVal String_1 As String, ByVal userState As Object)
        If (Me.getLinkLogForNodeOperationCompleted Is Nothing) Then
            Me.getLinkLogForNodeOperationCompleted = AddressOf Me.OngetLinkLogForNodeOperationCompleted
        End If
        Me.InvokeAsync("getLinkLogForNode", New Object() {String_1}, Me.getLinkLogForNodeOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Forwards the outcome to getLinkLogForNodeCompleted handlers, if there are any.
    ''' </summary>
    Private Sub OngetLinkLogForNodeOperationCompleted(ByVal arg As Object)
        If (Not (Me.getLinkLogForNodeCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent getLinkLogForNodeCompleted(Me, New getLinkLogForNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' A two-string query that returns the same LinkLog array type as getLinkLogForNode.
    ''' </summary>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
    Public Function getLinkLogs(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkLog()
        ' The two strings are sent positionally: String_1 first, then String_2.
        Dim results() As Object = Me.Invoke("getLinkLogs", New Object() {String_1, String_2})
        Return CType(results(0),LinkLog())
    End Function
    
    ''' <summary>
    ''' Starts getLinkLogs without blocking, with the same two-element argument array.
    ''' </summary>
    Public Function BegingetLinkLogs(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("getLinkLogs", New Object() {String_1, String_2}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Must receive the IAsyncResult from BegingetLinkLogs. A result from another Begin method
    ''' would not belong to this call.
    ''' </summary>
    Public Function EndgetLinkLogs(ByVal asyncResult As System.IAsyncResult) As LinkLog()
        ' EndInvoke rethrows here any SOAP fault or transport error from the call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LinkLog())
    End Function
    
End Class

End Namespace
