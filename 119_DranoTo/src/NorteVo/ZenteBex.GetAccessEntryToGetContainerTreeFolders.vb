' Acts as a SOAP client proxy for a remote service, built on SoapHttpClientProtocol, with remote
' operations offered as a blocking call, a Begin/End pair and event-based Async overloads. A call
' flows from a typed method into Invoke, BeginInvoke or InvokeAsync with the operation name and an
' Object array of arguments. The reply comes back as an Object array whose first element is cast
' to the declared return type. The event-based overloads share a per-operation completion delegate
' field, created on first use, that routes the finished call to a private handler raising the
' matching Completed event. An End method must receive the IAsyncResult returned by its own Begin
' method.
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
        ''' Binds the method as an RPC-style SOAP operation whose request and response wrappers sit
        ''' in the given namespace, while the SoapElementAttribute on the return type reads the
        ''' reply from an element named result. Changing either namespace or that element name stops
        ''' replies from matching the server's messages.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getAccessEntry(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> AccessEntry
            ' Invoke looks up the operation by this string, so it must equal the proxy method's
            ' name. Arguments are serialized in array order, so String_1 and String_2 go out by
            ' position, and swapping them sends the wrong values. The call blocks until the reply
            ' arrives. A SOAP fault surfaces as a SoapException and a transport failure as a
            ' WebException.
            Dim results() As Object = Me.Invoke("getAccessEntry", New Object() {String_1, String_2})
            ' Element 0 of the reply array holds the return value. A Nothing reply passes through
            ' CType as Nothing, and an object of another type raises InvalidCastException.
            Return CType(results(0),AccessEntry)
        End Function
        
        ''' <summary>
        ''' Starts the same request and returns at once. The callback, if given, runs when the reply
        ''' or a failure arrives, and asyncState rides on the returned IAsyncResult for the caller
        ''' to read back. Failures are not raised here but from EndgetAccessEntry.
        ''' </summary>
        Public Function BegingetAccessEntry(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getAccessEntry", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits if the request is still running, then yields the typed result. It must be given
        ''' the IAsyncResult returned by BegingetAccessEntry on this same instance.
        ''' </summary>
        Public Function EndgetAccessEntry(ByVal asyncResult As System.IAsyncResult) As AccessEntry
            ' EndInvoke rethrows any exception the request produced, so error handling for the
            ' Begin/End path belongs around this call, not around the Begin call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),AccessEntry)
        End Function
        
        ''' <summary>
        ''' Shorthand for callers that need no correlation token. With userState Nothing, a
        ''' getAccessEntryCompleted handler cannot tell overlapping calls apart by their state.
        ''' </summary>
        Public Overloads Sub getAccessEntryAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getAccessEntryAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns immediately and reports through the getAccessEntryCompleted event. userState
        ''' travels with the request and comes back in the event arguments, letting a handler match
        ''' replies when several calls are in flight.
        ''' </summary>
        Public Overloads Sub getAccessEntryAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' The completion delegate is created on the first async call and reused afterwards, so
            ' every getAccessEntryAsync call on this instance reports through the same private
            ' handler.
            If (Me.getAccessEntryOperationCompleted Is Nothing) Then
                Me.getAccessEntryOperationCompleted = AddressOf Me.OngetAccessEntryOperationCompleted
            End If
            ' InvokeAsync posts the delegate through the synchronization context captured when the
            ' call starts. OngetAccessEntryOperationCompleted therefore runs on that context, for
            ' example a UI thread, rather than on the thread that read the reply.
            Me.InvokeAsync("getAccessEntry", New Object() {String_1, String_2}, Me.getAccessEntryOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the completion from InvokeAsync and turns it into the typed
        ''' getAccessEntryCompleted event.
        ''' </summary>
        Private Sub OngetAccessEntryOperationCompleted(ByVal arg As Object)
            ' getAccessEntryCompletedEvent is the backing field Visual Basic creates for the
            ' event. Checking it skips building event arguments when nobody is subscribed, and in
            ' that case the reply is dropped.
            If (Not (Me.getAccessEntryCompletedEvent) Is Nothing) Then
                ' arg is the InvokeCompletedEventArgs that InvokeAsync hands to the completion
                ' delegate.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled travel with Results. A handler should check them before
                ' reading the reply, since a failed or cancelled call carries no usable result.
                ' UserState is the value given to getAccessEntryAsync.
                RaiseEvent getAccessEntryCompleted(Me, New getAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same RPC binding as getAccessEntry, here with one string parameter and a plain string
        ''' reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getActionData(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> String
            ' The one-element argument array maps to the operation's single parameter.
            Dim results() As Object = Me.Invoke("getActionData", New Object() {String_1})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The returned IAsyncResult is the only handle EndgetActionData accepts for this request.
        ''' </summary>
        Public Function BegingetActionData(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getActionData", New Object() {String_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Any exception raised during the request surfaces here rather than at BegingetActionData.
        ''' </summary>
        Public Function EndgetActionData(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so completions of concurrent calls look alike to the
        ''' handler.
        ''' </summary>
        Public Overloads Sub getActionDataAsync(ByVal String_1 As String)
            Me.getActionDataAsync(String_1, Nothing)
        End Sub
        
        Public Overloads Sub getActionDataAsync(ByVal String_1 As String, ByVal userState As Object)
            ' The delegate is built once per instance and kept in getActionDataOperationCompleted,
            ' separate from every other operation's delegate.
            If (Me.getActionDataOperationCompleted Is Nothing) Then
                Me.getActionDataOperationCompleted = AddressOf Me.OngetActionDataOperationCompleted
            End If
            ' Because this delegate is specific to getActionData, its completions never raise
            ' another operation's Completed event, even when several operations overlap on one
            ' instance.
            Me.InvokeAsync("getActionData", New Object() {String_1}, Me.getActionDataOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActionDataOperationCompleted(ByVal arg As Object)
            ' With no subscriber to getActionDataCompleted, the string reply is discarded.
            If (Not (Me.getActionDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The four values from the protocol's arguments are copied into the
                ' operation-specific event arguments, in the same order as the other handlers.
                RaiseEvent getActionDataCompleted(Me, New getActionDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns an array of LinkAction built from the reply's result element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getActionsForKeyword(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkAction()
            Dim results() As Object = Me.Invoke("getActionsForKeyword", New Object() {String_1})
            ' CType yields Nothing rather than an empty array when the reply is Nothing, so
            ' callers looping over the result should test for Nothing first.
            Return CType(results(0),LinkAction())
        End Function
        
        Public Function BegingetActionsForKeyword(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Only String_1 is sent; callback and asyncState stay on the client side with
            ' BeginInvoke.
            Return Me.BeginInvoke("getActionsForKeyword", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetActionsForKeyword(ByVal asyncResult As System.IAsyncResult) As LinkAction()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same Nothing-versus-empty-array caution applies to the asynchronous result.
            Return CType(results(0),LinkAction())
        End Function
        
        Public Overloads Sub getActionsForKeywordAsync(ByVal String_1 As String)
            Me.getActionsForKeywordAsync(String_1, Nothing)
        End Sub
        
        Public Overloads Sub getActionsForKeywordAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Lazy creation keeps one delegate instance for all getActionsForKeywordAsync calls on
            ' this client.
            If (Me.getActionsForKeywordOperationCompleted Is Nothing) Then
                Me.getActionsForKeywordOperationCompleted = AddressOf Me.OngetActionsForKeywordOperationCompleted
            End If
            Me.InvokeAsync("getActionsForKeyword", New Object() {String_1}, Me.getActionsForKeywordOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActionsForKeywordOperationCompleted(ByVal arg As Object)
            ' Skipping the event when unsubscribed also skips allocating
            ' getActionsForKeywordCompletedEventArgs.
            If (Not (Me.getActionsForKeywordCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getActionsForKeywordCompleted(Me, New getActionsForKeywordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getActionsForLink(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkAction()
            ' Shares its signature and return type with getActionsForKeyword and differs only in
            ' the operation name sent. Copying one into the other without changing this string
            ' would call the wrong remote operation.
            Dim results() As Object = Me.Invoke("getActionsForLink", New Object() {String_1})
            Return CType(results(0),LinkAction())
        End Function
        
        Public Function BegingetActionsForLink(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Argument order and operation name here must stay identical to the synchronous
            ' getActionsForLink.
            Return Me.BeginInvoke("getActionsForLink", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetActionsForLink(ByVal asyncResult As System.IAsyncResult) As LinkAction()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),LinkAction())
        End Function
        
        Public Overloads Sub getActionsForLinkAsync(ByVal String_1 As String)
            ' Forwards to the overload that takes userState, passing Nothing.
            Me.getActionsForLinkAsync(String_1, Nothing)
        End Sub
        
        Public Overloads Sub getActionsForLinkAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getActionsForLinkOperationCompleted Is Nothing) Then
                Me.getActionsForLinkOperationCompleted = AddressOf Me.OngetActionsForLinkOperationCompleted
            End If
            ' userState is handed to InvokeAsync unchanged and comes back through
            ' getActionsForLinkCompleted.
            Me.InvokeAsync("getActionsForLink", New Object() {String_1}, Me.getActionsForLinkOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActionsForLinkOperationCompleted(ByVal arg As Object)
            If (Not (Me.getActionsForLinkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results still holds the raw Object array; the typed event arguments class is
                ' what exposes it to subscribers.
                RaiseEvent getActionsForLinkCompleted(Me, New getActionsForLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getActiveNodes(ByVal arrayOfString_1() As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode()
            ' The whole string array goes in as one element of the argument array, so it is
            ' serialized as a single array parameter. Passing arrayOfString_1 directly as the
            ' argument array would also compile, because a String array converts to an Object
            ' array, but it would spread each string into a separate parameter. For example, two
            ' strings must become a one-element Object array holding that string array, not a
            ' two-element array.
            Dim results() As Object = Me.Invoke("getActiveNodes", New Object() {arrayOfString_1})
            ' The reply is a DesignMapNode array, and a Nothing reply stays Nothing.
            Return CType(results(0),DesignMapNode())
        End Function
        
        Public Function BegingetActiveNodes(ByVal arrayOfString_1() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Wraps the array the same way as getActiveNodes, so both paths send identical
            ' messages.
            Return Me.BeginInvoke("getActiveNodes", New Object() {arrayOfString_1}, callback, asyncState)
        End Function
        
        Public Function EndgetActiveNodes(ByVal asyncResult As System.IAsyncResult) As DesignMapNode()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode())
        End Function
        
        Public Overloads Sub getActiveNodesAsync(ByVal arrayOfString_1() As String)
            Me.getActiveNodesAsync(arrayOfString_1, Nothing)
        End Sub
        
        Public Overloads Sub getActiveNodesAsync(ByVal arrayOfString_1() As String, ByVal userState As Object)
            If (Me.getActiveNodesOperationCompleted Is Nothing) Then
                Me.getActiveNodesOperationCompleted = AddressOf Me.OngetActiveNodesOperationCompleted
            End If
            ' The array is wrapped here too. Changing the wrapping in only one of the three call
            ' styles would make them disagree on the wire.
            Me.InvokeAsync("getActiveNodes", New Object() {arrayOfString_1}, Me.getActiveNodesOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActiveNodesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getActiveNodesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getActiveNodesCompleted(Me, New getActiveNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getAffected(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' int_2 is boxed into the Object array and serialized as an integer. The three
            ' arguments must keep this order to line up with the operation's parameters.
            Dim results() As Object = Me.Invoke("getAffected", New Object() {arrayOfString_1, int_2, arrayOfString_3})
            Return CType(results(0),DesignMap)
        End Function
        
        Public Function BegingetAffected(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' callback and asyncState follow the three operation arguments and are consumed by
            ' BeginInvoke, not sent to the server.
            Return Me.BeginInvoke("getAffected", New Object() {arrayOfString_1, int_2, arrayOfString_3}, callback, asyncState)
        End Function
        
        Public Function EndgetAffected(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        Public Overloads Sub getAffectedAsync(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String)
            ' Forwards all three arguments unchanged with userState Nothing.
            Me.getAffectedAsync(arrayOfString_1, int_2, arrayOfString_3, Nothing)
        End Sub
        
        Public Overloads Sub getAffectedAsync(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal userState As Object)
            If (Me.getAffectedOperationCompleted Is Nothing) Then
                Me.getAffectedOperationCompleted = AddressOf Me.OngetAffectedOperationCompleted
            End If
            ' The same three-element argument array as the synchronous form is sent, in the same
            ' order.
            Me.InvokeAsync("getAffected", New Object() {arrayOfString_1, int_2, arrayOfString_3}, Me.getAffectedOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAffectedOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAffectedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A subscriber receives the DesignMap reply, or the error if the call failed,
                ' through getAffectedCompletedEventArgs.
                RaiseEvent getAffectedCompleted(Me, New getAffectedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getAffecting(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' Same parameters and return type as getAffected; only this operation name tells the
            ' server which one is meant.
            Dim results() As Object = Me.Invoke("getAffecting", New Object() {arrayOfString_1, int_2, arrayOfString_3})
            Return CType(results(0),DesignMap)
        End Function
        
        Public Function BegingetAffecting(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The operation name here must stay getAffecting, or the Begin path would silently
            ' call getAffected or another operation.
            Return Me.BeginInvoke("getAffecting", New Object() {arrayOfString_1, int_2, arrayOfString_3}, callback, asyncState)
        End Function
        
        Public Function EndgetAffecting(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        Public Overloads Sub getAffectingAsync(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String)
            Me.getAffectingAsync(arrayOfString_1, int_2, arrayOfString_3, Nothing)
        End Sub
        
        Public Overloads Sub getAffectingAsync(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal userState As Object)
            If (Me.getAffectingOperationCompleted Is Nothing) Then
                ' getAffectingOperationCompleted is initialised independently of
                ' getAffectedOperationCompleted, so each of the two look-alike operations raises
                ' its own event.
                Me.getAffectingOperationCompleted = AddressOf Me.OngetAffectingOperationCompleted
            End If
            Me.InvokeAsync("getAffecting", New Object() {arrayOfString_1, int_2, arrayOfString_3}, Me.getAffectingOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAffectingOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAffectingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getAffectingCompleted(Me, New getAffectingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getAllRuleTypes() As <System.Xml.Serialization.SoapElementAttribute("result")> RuleType()
            ' New Object(-1) {} is a zero-length array, since -1 is the upper bound, and it
            ' matches an operation that takes no parameters.
            Dim results() As Object = Me.Invoke("getAllRuleTypes", New Object(-1) {})
            Return CType(results(0),RuleType())
        End Function
        
        Public Function BegingetAllRuleTypes(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends the same empty argument array. Only callback and asyncState are supplied.
            Return Me.BeginInvoke("getAllRuleTypes", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndgetAllRuleTypes(ByVal asyncResult As System.IAsyncResult) As RuleType()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RuleType())
        End Function
        
        Public Overloads Sub getAllRuleTypesAsync()
            ' The parameterless shorthand supplies Nothing as userState.
            Me.getAllRuleTypesAsync(Nothing)
        End Sub
        
        Public Overloads Sub getAllRuleTypesAsync(ByVal userState As Object)
            If (Me.getAllRuleTypesOperationCompleted Is Nothing) Then
                Me.getAllRuleTypesOperationCompleted = AddressOf Me.OngetAllRuleTypesOperationCompleted
            End If
            ' The empty argument array is still required here; InvokeAsync is given an array with
            ' no elements rather than a list of values.
            Me.InvokeAsync("getAllRuleTypes", New Object(-1) {}, Me.getAllRuleTypesOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAllRuleTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAllRuleTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The RuleType array reaches subscribers through getAllRuleTypesCompletedEventArgs
                ' together with any error.
                RaiseEvent getAllRuleTypesCompleted(Me, New getAllRuleTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getAllViews(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignView()
            ' A single string selects what the server returns; the reply is cast to a DesignView
            ' array.
            Dim results() As Object = Me.Invoke("getAllViews", New Object() {String_1})
            Return CType(results(0),DesignView())
        End Function
        
        Public Function BegingetAllViews(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getAllViews", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetAllViews(ByVal asyncResult As System.IAsyncResult) As DesignView()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignView())
        End Function
        
        Public Overloads Sub getAllViewsAsync(ByVal String_1 As String)
            Me.getAllViewsAsync(String_1, Nothing)
        End Sub
        
        Public Overloads Sub getAllViewsAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getAllViewsOperationCompleted Is Nothing) Then
                ' Created on the first getAllViewsAsync call and then shared by all later ones on
                ' this instance.
                Me.getAllViewsOperationCompleted = AddressOf Me.OngetAllViewsOperationCompleted
            End If
            Me.InvokeAsync("getAllViews", New Object() {String_1}, Me.getAllViewsOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAllViewsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAllViewsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getAllViewsCompleted(Me, New getAllViewsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getCPMNodes() As <System.Xml.Serialization.SoapElementAttribute("result")> CPMTreeNode()
            ' Takes no arguments, so a zero-length argument array is sent, as for getAllRuleTypes.
            Dim results() As Object = Me.Invoke("getCPMNodes", New Object(-1) {})
            Return CType(results(0),CPMTreeNode())
        End Function
        
        Public Function BegingetCPMNodes(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getCPMNodes", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndgetCPMNodes(ByVal asyncResult As System.IAsyncResult) As CPMTreeNode()
            ' EndInvoke waits for completion if needed and rethrows request failures before the
            ' cast below runs.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CPMTreeNode())
        End Function
        
        Public Overloads Sub getCPMNodesAsync()
            Me.getCPMNodesAsync(Nothing)
        End Sub
        
        Public Overloads Sub getCPMNodesAsync(ByVal userState As Object)
            If (Me.getCPMNodesOperationCompleted Is Nothing) Then
                Me.getCPMNodesOperationCompleted = AddressOf Me.OngetCPMNodesOperationCompleted
            End If
            Me.InvokeAsync("getCPMNodes", New Object(-1) {}, Me.getCPMNodesOperationCompleted, userState)
        End Sub
        
        Private Sub OngetCPMNodesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getCPMNodesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised on the synchronization context captured when getCPMNodesAsync was called.
                RaiseEvent getCPMNodesCompleted(Me, New getCPMNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getCTNSByDesignNodeID(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> ContainerTreeNode()
            ' Returns the same ContainerTreeNode array type as getContainerTreeFolders, but from
            ' one string argument.
            Dim results() As Object = Me.Invoke("getCTNSByDesignNodeID", New Object() {String_1})
            Return CType(results(0),ContainerTreeNode())
        End Function
        
        Public Function BegingetCTNSByDesignNodeID(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getCTNSByDesignNodeID", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetCTNSByDesignNodeID(ByVal asyncResult As System.IAsyncResult) As ContainerTreeNode()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContainerTreeNode())
        End Function
        
        Public Overloads Sub getCTNSByDesignNodeIDAsync(ByVal String_1 As String)
            Me.getCTNSByDesignNodeIDAsync(String_1, Nothing)
        End Sub
        
        Public Overloads Sub getCTNSByDesignNodeIDAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getCTNSByDesignNodeIDOperationCompleted Is Nothing) Then
                ' Binding the handler once keeps every getCTNSByDesignNodeIDAsync completion on
                ' one code path.
                Me.getCTNSByDesignNodeIDOperationCompleted = AddressOf Me.OngetCTNSByDesignNodeIDOperationCompleted
            End If
            Me.InvokeAsync("getCTNSByDesignNodeID", New Object() {String_1}, Me.getCTNSByDesignNodeIDOperationCompleted, userState)
        End Sub
        
        Private Sub OngetCTNSByDesignNodeIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.getCTNSByDesignNodeIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getCTNSByDesignNodeIDCompleted(Me, New getCTNSByDesignNodeIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getClosure(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' Same parameter shape as getAffected and getAffecting, an array, an integer and an
            ' array, and it too returns a DesignMap.
            Dim results() As Object = Me.Invoke("getClosure", New Object() {arrayOfString_1, int_2, arrayOfString_3})
            Return CType(results(0),DesignMap)
        End Function
        
        Public Function BegingetClosure(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The three operation arguments are sent in the same order as in getClosure.
            Return Me.BeginInvoke("getClosure", New Object() {arrayOfString_1, int_2, arrayOfString_3}, callback, asyncState)
        End Function
        
        Public Function EndgetClosure(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        Public Overloads Sub getClosureAsync(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String)
            Me.getClosureAsync(arrayOfString_1, int_2, arrayOfString_3, Nothing)
        End Sub
        
        Public Overloads Sub getClosureAsync(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal userState As Object)
            If (Me.getClosureOperationCompleted Is Nothing) Then
                Me.getClosureOperationCompleted = AddressOf Me.OngetClosureOperationCompleted
            End If
            Me.InvokeAsync("getClosure", New Object() {arrayOfString_1, int_2, arrayOfString_3}, Me.getClosureOperationCompleted, userState)
        End Sub
        
        Private Sub OngetClosureOperationCompleted(ByVal arg As Object)
            If (Not (Me.getClosureCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getClosureCompleted(Me, New getClosureCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getClosure2(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal int_4 As Integer) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' A separate operation from getClosure with an extra trailing integer int_4. The
            ' argument array grows to four elements in this order, and BegingetClosure2 and
            ' getClosure2Async must send the same four.
            Dim results() As Object = Me.Invoke("getClosure2", New Object() {arrayOfString_1, int_2, arrayOfString_3, int_4})
            Return CType(results(0),DesignMap)
        End Function
        
        Public Function BegingetClosure2(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal int_4 As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' int_4 is the fourth argument; callback and asyncState are not part of the message.
            Return Me.BeginInvoke("getClosure2", New Object() {arrayOfString_1, int_2, arrayOfString_3, int_4}, callback, asyncState)
        End Function
        
        Public Function EndgetClosure2(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        Public Overloads Sub getClosure2Async(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal int_4 As Integer)
            ' Forwards all four operation arguments, including int_4, with userState Nothing.
            Me.getClosure2Async(arrayOfString_1, int_2, arrayOfString_3, int_4, Nothing)
        End Sub
        
        Public Overloads Sub getClosure2Async(ByVal arrayOfString_1() As String, ByVal int_2 As Integer, ByVal arrayOfString_3() As String, ByVal int_4 As Integer, ByVal userState As Object)
            If (Me.getClosure2OperationCompleted Is Nothing) Then
                Me.getClosure2OperationCompleted = AddressOf Me.OngetClosure2OperationCompleted
            End If
            ' The four-element argument array here must match the synchronous getClosure2 element
            ' for element.
            Me.InvokeAsync("getClosure2", New Object() {arrayOfString_1, int_2, arrayOfString_3, int_4}, Me.getClosure2OperationCompleted, userState)
        End Sub
        
        Private Sub OngetClosure2OperationCompleted(ByVal arg As Object)
            If (Not (Me.getClosure2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getClosure2Completed(Me, New getClosure2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getComponent(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' Returns a DesignMap, like the closure operations, but from a single string argument.
            Dim results() As Object = Me.Invoke("getComponent", New Object() {String_1})
            Return CType(results(0),DesignMap)
        End Function
        
        Public Function BegingetComponent(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getComponent", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetComponent(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        Public Overloads Sub getComponentAsync(ByVal String_1 As String)
            Me.getComponentAsync(String_1, Nothing)
        End Sub
        
        Public Overloads Sub getComponentAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getComponentOperationCompleted Is Nothing) Then
                Me.getComponentOperationCompleted = AddressOf Me.OngetComponentOperationCompleted
            End If
            ' The string is wrapped in a one-element argument array, as in the synchronous
            ' getComponent.
            Me.InvokeAsync("getComponent", New Object() {String_1}, Me.getComponentOperationCompleted, userState)
        End Sub
        
        Private Sub OngetComponentOperationCompleted(ByVal arg As Object)
            If (Not (Me.getComponentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getComponentCompleted(Me, New getComponentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getContainerTreeFolders(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> ContainerTreeNode()
            ' Two strings are sent by position and the reply is cast to a ContainerTreeNode array,
            ' with Nothing passed through as Nothing.
            Dim results() As Object = Me.Invoke("getContainerTreeFolders", New Object() {String_1, String_2})
            Return CType(results(0),ContainerTreeNode())
        End Function
        
        Public Function BegingetContainerTreeFolders(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends the same two-element argument array as getContainerTreeFolders. callback and
            ' asyncState are used only on the client.
            Return Me.BeginInvoke("getContainerTreeFolders", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        Public Function EndgetContainerTreeFolders(ByVal asyncResult As System.IAsyncResult) As ContainerTreeNode()
            ' The IAsyncResult must be the one BegingetContainerTreeFolders returned, and any
            ' failure from the request is rethrown here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContainerTreeNode())
        End Function
        
        ''' <summary>
        ''' Forwards both strings with Nothing as the third argument to the three-argument overload
        ''' of the same name.
        ''' </summary>
        Public Overloads Sub getContainerTreeFoldersAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getContainerTreeFoldersAsync(String_1, String_2, Nothing)
        End Sub
        
    End Class
    
End Namespace
