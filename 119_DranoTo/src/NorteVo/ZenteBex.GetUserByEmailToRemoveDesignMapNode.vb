' Wraps a remote SOAP service in typed Visual Basic calls, with most operations offered in three
' forms: a blocking method built on Invoke, a Begin/End pair built on BeginInvoke and EndInvoke,
' and an ...Async method whose result comes back as an event. The blocking and Begin/End forms
' pass arguments as an object array in parameter order and cast element 0 of the returned array to
' the declared result type. The event form keeps one completion delegate per operation in a field,
' created on first use. The matching On...OperationCompleted handler then turns the base class's
' InvokeCompletedEventArgs into an operation-specific args object and raises the event. The remote
' operations look up users, fetch a view, log a link, prepare a store, and remove entries,
' containers, nodes and design maps.
Namespace NorteVo

    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Starts getServerStatus without blocking the caller. The outcome arrives later through
        ''' getServerStatusCompleted rather than as a return value, and userState is handed back
        ''' unchanged in the event args so the caller can tell overlapping calls apart.
        ''' </summary>
        Public Overloads Sub getServerStatusAsync(ByVal userState As Object)
            ' The completion delegate is created only once and then cached in the field, so
            ' repeated calls reuse the same delegate instead of allocating a new one each time.
            If (Me.getServerStatusOperationCompleted Is Nothing) Then
                Me.getServerStatusOperationCompleted = AddressOf Me.OngetServerStatusOperationCompleted
            End If
            ' New Object(-1) {} is an array with upper bound -1, which means zero elements. The
            ' operation is sent with no parameters, and an empty array is passed rather than
            ' Nothing.
            Me.InvokeAsync("getServerStatus", New Object(-1) {}, Me.getServerStatusOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Receives the base class's completion callback. Because InvokeAsync tracks the call with
        ''' an AsyncOperation, this usually runs in the synchronization context that was current
        ''' when getServerStatusAsync was called, such as a UI thread.
        ''' </summary>
        Private Sub OngetServerStatusOperationCompleted(ByVal arg As Object)
            ' In Visual Basic, getServerStatusCompletedEvent is the hidden delegate behind the
            ' event. When nothing is subscribed the result is dropped silently; no exception is
            ' raised and nothing is stored.
            If (Not (Me.getServerStatusCompletedEvent) Is Nothing) Then
                ' The base class always passes an InvokeCompletedEventArgs here, so the cast
                ' cannot fail. It carries the results array, any fault or transport exception, the
                ' cancel flag, and the original userState.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are forwarded in that order. A failed
                ' call is reported through Error rather than thrown on this thread, so handlers
                ' must check Error before reading the result.
                RaiseEvent getServerStatusCompleted(Me, New getServerStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' RPC-style SOAP with an empty SOAPAction header. Request and response wrapper elements
        ''' are qualified with the given namespace, and the return value is serialized as an element
        ''' named "result".
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function getUserByEmail(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> User
            ' The string passed to Invoke must match this method's name, because the base class
            ' finds the attributed method by that name to build the message. The array must list
            ' arguments in the same order as the parameters, since the serializer matches them by
            ' position.
            Dim results() As Object = Me.Invoke("getUserByEmail", New Object() {String_1})
            ' Element 0 of the returned array holds the SOAP return value; any further elements
            ' would be out parameters. A Nothing result casts to Nothing, so a lookup that finds
            ' no user returns Nothing instead of throwing.
            Return CType(results(0), User)
        End Function

        ''' <summary>
        ''' Starts the same request as getUserByEmail and returns at once. The callback runs when
        ''' the response arrives, and asyncState is exposed as IAsyncResult.AsyncState.
        ''' </summary>
        Public Function BegingetUserByEmail(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getUserByEmail", New Object() {String_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Must receive the IAsyncResult returned by BegingetUserByEmail. It blocks until the
        ''' response arrives, and it rethrows here any SOAP fault or network error from the request.
        ''' </summary>
        Public Function EndgetUserByEmail(ByVal asyncResult As System.IAsyncResult) As User
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), User)
        End Function

        ''' <summary>
        ''' Convenience overload: it passes Nothing as userState, so the completion event cannot
        ''' tell this call apart from others started the same way.
        ''' </summary>
        Public Overloads Sub getUserByEmailAsync(ByVal String_1 As String)
            Me.getUserByEmailAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' A non-null userState is also the key that CancelAsync uses to find this pending call.
        ''' The base class rejects a userState that is already in use by another pending call.
        ''' </summary>
        Public Overloads Sub getUserByEmailAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getUserByEmailOperationCompleted Is Nothing) Then
                Me.getUserByEmailOperationCompleted = AddressOf Me.OngetUserByEmailOperationCompleted
            End If
            ' The arguments go into a new array on each call, so changing String_1 afterwards does
            ' not affect the request in flight.
            Me.InvokeAsync("getUserByEmail", New Object() {String_1}, Me.getUserByEmailOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Same role as OngetServerStatusOperationCompleted, but it builds
        ''' getUserByEmailCompletedEventArgs, which is expected to expose the User taken from the
        ''' results array.
        ''' </summary>
        Private Sub OngetUserByEmailOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getUserByEmailCompleted(Me, New getUserByEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same SOAP shape as getUserByEmail. Only the operation name differs, so the server
        ''' decides how String_1 is interpreted as an identifier.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function getUserByID(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> User
            Dim results() As Object = Me.Invoke("getUserByID", New Object() {String_1})
            ' Behaves like getUserByEmail: an empty "result" yields Nothing, and an element of a
            ' different type makes CType throw InvalidCastException.
            Return CType(results(0), User)
        End Function

        ''' <summary>
        ''' The request is built the moment this returns, from the String_1 value at that point.
        ''' </summary>
        Public Function BegingetUserByID(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getUserByID", New Object() {String_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Each IAsyncResult may be ended only once, by this method and not by another operation's
        ''' End method, because the cast below assumes a User result.
        ''' </summary>
        Public Function EndgetUserByID(ByVal asyncResult As System.IAsyncResult) As User
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), User)
        End Function

        ''' <summary>
        ''' Forwards to the two-argument overload with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getUserByIDAsync(ByVal String_1 As String)
            Me.getUserByIDAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' If this is called twice before the first call completes, both calls share the one cached
        ''' delegate, and the handler is told apart only by userState.
        ''' </summary>
        Public Overloads Sub getUserByIDAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getUserByIDOperationCompleted Is Nothing) Then
                Me.getUserByIDOperationCompleted = AddressOf Me.OngetUserByIDOperationCompleted
            End If
            Me.InvokeAsync("getUserByID", New Object() {String_1}, Me.getUserByIDOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises getUserByIDCompleted only when at least one handler is attached.
        ''' </summary>
        Private Sub OngetUserByIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getUserByIDCompleted(Me, New getUserByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Returns the whole user list as an array in a single response, so the cost of the call
        ''' grows with the number of users on the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function getUsers() As <System.Xml.Serialization.SoapElementAttribute("result")> User()
            ' No parameters are sent, so an empty array is passed, just as for getServerStatus.
            Dim results() As Object = Me.Invoke("getUsers", New Object(-1) {})
            ' The cast is to User(), not User. If the server returns no element the result is
            ' Nothing, and an empty list yields an array of length 0, so callers should handle
            ' both cases.
            Return CType(results(0), User())
        End Function

        ''' <summary>
        ''' There are no request arguments, so only the callback and state are passed through.
        ''' </summary>
        Public Function BegingetUsers(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getUsers", New Object(-1) {}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the same User() array that getUsers would have returned. Faults are rethrown
        ''' here, not in BegingetUsers.
        ''' </summary>
        Public Function EndgetUsers(ByVal asyncResult As System.IAsyncResult) As User()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), User())
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub getUsersAsync()
            Me.getUsersAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Note that getUsersAsync(Nothing) resolves to this overload as well, which gives the same
        ''' result as the parameterless one.
        ''' </summary>
        Public Overloads Sub getUsersAsync(ByVal userState As Object)
            If (Me.getUsersOperationCompleted Is Nothing) Then
                Me.getUsersOperationCompleted = AddressOf Me.OngetUsersOperationCompleted
            End If
            Me.InvokeAsync("getUsers", New Object(-1) {}, Me.getUsersOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Wraps the outcome in getUsersCompletedEventArgs before raising getUsersCompleted.
        ''' </summary>
        Private Sub OngetUsersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUsersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getUsersCompleted(Me, New getUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes two strings and returns a DesignMap. Both are sent as separate RPC parameters,
        ''' named in the message after String_1 and String_2.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function getView(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' Order matters: String_1 is element 0 and String_2 is element 1. Swapping them would
            ' send each value under the other's parameter.
            Dim results() As Object = Me.Invoke("getView", New Object() {String_1, String_2})
            ' A DesignMap, along with whatever nested objects it holds, is rebuilt from the
            ' SOAP-encoded response by the XML serializer.
            Return CType(results(0), DesignMap)
        End Function

        ''' <summary>
        ''' Both strings are captured into the request array before this returns.
        ''' </summary>
        Public Function BegingetView(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getView", New Object() {String_1, String_2}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Blocks until the DesignMap response arrives if it has not already.
        ''' </summary>
        Public Function EndgetView(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), DesignMap)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState, keeping the argument order.
        ''' </summary>
        Public Overloads Sub getViewAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getViewAsync(String_1, String_2, Nothing)
        End Sub

        ''' <summary>
        ''' Builds the same two-element array as getView, so both calls produce identical requests.
        ''' </summary>
        Public Overloads Sub getViewAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.getViewOperationCompleted Is Nothing) Then
                Me.getViewOperationCompleted = AddressOf Me.OngetViewOperationCompleted
            End If
            Me.InvokeAsync("getView", New Object() {String_1, String_2}, Me.getViewOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises getViewCompleted with getViewCompletedEventArgs only when a handler is attached.
        ''' </summary>
        Private Sub OngetViewOperationCompleted(ByVal arg As Object)
            If (Not (Me.getViewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getViewCompleted(Me, New getViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends a whole LinkLog object. The server's reply is reduced to a Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function logLink(ByVal LinkLog_1 As LinkLog) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("logLink", New Object() {LinkLog_1})
            ' In Visual Basic, CType(Nothing, Boolean) gives False. For example, if results(0) is
            ' Nothing, logLink returns False, which looks the same as the server answering False.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' The LinkLog reference is placed in the argument array, and it is serialized when the
        ''' request is written.
        ''' </summary>
        Public Function BeginlogLink(ByVal LinkLog_1 As LinkLog, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("logLink", New Object() {LinkLog_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Same Boolean conversion as logLink: a missing result reads as False.
        ''' </summary>
        Public Function EndlogLink(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub logLinkAsync(ByVal LinkLog_1 As LinkLog)
            Me.logLinkAsync(LinkLog_1, Nothing)
        End Sub

        ''' <summary>
        ''' Uses its own cached delegate, logLinkOperationCompleted, so completion events from
        ''' different operations never share a handler.
        ''' </summary>
        Public Overloads Sub logLinkAsync(ByVal LinkLog_1 As LinkLog, ByVal userState As Object)
            If (Me.logLinkOperationCompleted Is Nothing) Then
                Me.logLinkOperationCompleted = AddressOf Me.OnlogLinkOperationCompleted
            End If
            Me.InvokeAsync("logLink", New Object() {LinkLog_1}, Me.logLinkOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises logLinkCompleted with the results, error, cancel flag and userState.
        ''' </summary>
        Private Sub OnlogLinkOperationCompleted(ByVal arg As Object)
            If (Not (Me.logLinkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent logLinkCompleted(Me, New logLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends a KnowledgeStore object and returns the server's Boolean answer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function prepareKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' One-element argument array holding the store.
            Dim results() As Object = Me.Invoke("prepareKnowledgeStore", New Object() {KnowledgeStore_1})
            ' Casting Nothing to Boolean gives False, so a missing result reads as False, as in
            ' logLink.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' APM start for prepareKnowledgeStore. Pair it with EndprepareKnowledgeStore.
        ''' </summary>
        Public Function BeginprepareKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("prepareKnowledgeStore", New Object() {KnowledgeStore_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows any failure and then converts element 0 to Boolean.
        ''' </summary>
        Public Function EndprepareKnowledgeStore(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub prepareKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore)
            Me.prepareKnowledgeStoreAsync(KnowledgeStore_1, Nothing)
        End Sub

        ''' <summary>
        ''' The delegate is created lazily and the call is queued through InvokeAsync, following the
        ''' same pattern as the other Async methods.
        ''' </summary>
        Public Overloads Sub prepareKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal userState As Object)
            If (Me.prepareKnowledgeStoreOperationCompleted Is Nothing) Then
                Me.prepareKnowledgeStoreOperationCompleted = AddressOf Me.OnprepareKnowledgeStoreOperationCompleted
            End If
            Me.InvokeAsync("prepareKnowledgeStore", New Object() {KnowledgeStore_1}, Me.prepareKnowledgeStoreOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises prepareKnowledgeStoreCompleted only when the event has subscribers.
        ''' </summary>
        Private Sub OnprepareKnowledgeStoreOperationCompleted(ByVal arg As Object)
            If (Not (Me.prepareKnowledgeStoreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent prepareKnowledgeStoreCompleted(Me, New prepareKnowledgeStoreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends the AccessEntry to the server. The Boolean result reflects only what the server
        ''' returned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeAccessEntry(ByVal AccessEntry_1 As AccessEntry) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The entry object is sent as the single RPC parameter.
            Dim results() As Object = Me.Invoke("removeAccessEntry", New Object() {AccessEntry_1})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Non-blocking start of removeAccessEntry.
        ''' </summary>
        Public Function BeginremoveAccessEntry(ByVal AccessEntry_1 As AccessEntry, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeAccessEntry", New Object() {AccessEntry_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Must be given the IAsyncResult from BeginremoveAccessEntry.
        ''' </summary>
        Public Function EndremoveAccessEntry(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeAccessEntryAsync(ByVal AccessEntry_1 As AccessEntry)
            Me.removeAccessEntryAsync(AccessEntry_1, Nothing)
        End Sub

        ''' <summary>
        ''' Caches removeAccessEntryOperationCompleted on first use.
        ''' </summary>
        Public Overloads Sub removeAccessEntryAsync(ByVal AccessEntry_1 As AccessEntry, ByVal userState As Object)
            If (Me.removeAccessEntryOperationCompleted Is Nothing) Then
                Me.removeAccessEntryOperationCompleted = AddressOf Me.OnremoveAccessEntryOperationCompleted
            End If
            Me.InvokeAsync("removeAccessEntry", New Object() {AccessEntry_1}, Me.removeAccessEntryOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as removeAccessEntryCompletedEventArgs.
        ''' </summary>
        Private Sub OnremoveAccessEntryOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeAccessEntryCompleted(Me, New removeAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Single-string removal call. The string is sent as-is, and any checks on it happen only
        ''' on the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeCPMNode(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The CPM node is identified by one string argument.
            Dim results() As Object = Me.Invoke("removeCPMNode", New Object() {String_1})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Begin form of removeCPMNode.
        ''' </summary>
        Public Function BeginremoveCPMNode(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeCPMNode", New Object() {String_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' The Boolean comes from element 0, and Nothing becomes False.
        ''' </summary>
        Public Function EndremoveCPMNode(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeCPMNodeAsync(ByVal String_1 As String)
            Me.removeCPMNodeAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Queues removeCPMNode through InvokeAsync with its own completion delegate.
        ''' </summary>
        Public Overloads Sub removeCPMNodeAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.removeCPMNodeOperationCompleted Is Nothing) Then
                Me.removeCPMNodeOperationCompleted = AddressOf Me.OnremoveCPMNodeOperationCompleted
            End If
            Me.InvokeAsync("removeCPMNode", New Object() {String_1}, Me.removeCPMNodeOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises removeCPMNodeCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnremoveCPMNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeCPMNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeCPMNodeCompleted(Me, New removeCPMNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Two-string removal call. As with getView, the order of String_1 and String_2 decides
        ''' which value goes to which parameter.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeContainer(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' String_1 goes to element 0 and String_2 to element 1.
            Dim results() As Object = Me.Invoke("removeContainer", New Object() {String_1, String_2})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Both strings are captured for the request before this returns.
        ''' </summary>
        Public Function BeginremoveContainer(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeContainer", New Object() {String_1, String_2}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows any failure, then converts the result to Boolean.
        ''' </summary>
        Public Function EndremoveContainer(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState, keeping the argument order.
        ''' </summary>
        Public Overloads Sub removeContainerAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.removeContainerAsync(String_1, String_2, Nothing)
        End Sub

        ''' <summary>
        ''' Uses the removeContainerOperationCompleted delegate, which is created on first use.
        ''' </summary>
        Public Overloads Sub removeContainerAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.removeContainerOperationCompleted Is Nothing) Then
                Me.removeContainerOperationCompleted = AddressOf Me.OnremoveContainerOperationCompleted
            End If
            Me.InvokeAsync("removeContainer", New Object() {String_1, String_2}, Me.removeContainerOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Wraps the outcome in removeContainerCompletedEventArgs.
        ''' </summary>
        Private Sub OnremoveContainerOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeContainerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeContainerCompleted(Me, New removeContainerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Single-string removal for a container tree node. Its shape matches removeCPMNode, and
        ''' only the operation name differs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeContainerTreeNode(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The operation name passed here selects the attributed method that defines the
            ' message.
            Dim results() As Object = Me.Invoke("removeContainerTreeNode", New Object() {String_1})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Begin form of removeContainerTreeNode.
        ''' </summary>
        Public Function BeginremoveContainerTreeNode(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeContainerTreeNode", New Object() {String_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' The End call pairs with BeginremoveContainerTreeNode.
        ''' </summary>
        Public Function EndremoveContainerTreeNode(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeContainerTreeNodeAsync(ByVal String_1 As String)
            Me.removeContainerTreeNodeAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Caches the delegate the first time it is needed, then calls InvokeAsync.
        ''' </summary>
        Public Overloads Sub removeContainerTreeNodeAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.removeContainerTreeNodeOperationCompleted Is Nothing) Then
                Me.removeContainerTreeNodeOperationCompleted = AddressOf Me.OnremoveContainerTreeNodeOperationCompleted
            End If
            Me.InvokeAsync("removeContainerTreeNode", New Object() {String_1}, Me.removeContainerTreeNodeOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises removeContainerTreeNodeCompleted only when it has subscribers.
        ''' </summary>
        Private Sub OnremoveContainerTreeNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeContainerTreeNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeContainerTreeNodeCompleted(Me, New removeContainerTreeNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Removes a design map identified by one string, returning the server's Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeDesignMap(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' One-element argument array.
            Dim results() As Object = Me.Invoke("removeDesignMap", New Object() {String_1})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Begin form of removeDesignMap.
        ''' </summary>
        Public Function BeginremoveDesignMap(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeDesignMap", New Object() {String_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' A missing result converts to False.
        ''' </summary>
        Public Function EndremoveDesignMap(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeDesignMapAsync(ByVal String_1 As String)
            Me.removeDesignMapAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Completion is routed through OnremoveDesignMapOperationCompleted.
        ''' </summary>
        Public Overloads Sub removeDesignMapAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.removeDesignMapOperationCompleted Is Nothing) Then
                Me.removeDesignMapOperationCompleted = AddressOf Me.OnremoveDesignMapOperationCompleted
            End If
            Me.InvokeAsync("removeDesignMap", New Object() {String_1}, Me.removeDesignMapOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Builds removeDesignMapCompletedEventArgs from the base args.
        ''' </summary>
        Private Sub OnremoveDesignMapOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeDesignMapCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeDesignMapCompleted(Me, New removeDesignMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes a DesignMapAccessEntry object rather than a key string, so the whole object is
        ''' serialized into the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeDesignMapAccessEntry(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The entry is sent as the sole parameter.
            Dim results() As Object = Me.Invoke("removeDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Begin form of removeDesignMapAccessEntry.
        ''' </summary>
        Public Function BeginremoveDesignMapAccessEntry(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows any failure, then converts element 0 to Boolean.
        ''' </summary>
        Public Function EndremoveDesignMapAccessEntry(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeDesignMapAccessEntryAsync(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry)
            Me.removeDesignMapAccessEntryAsync(DesignMapAccessEntry_1, Nothing)
        End Sub

        ''' <summary>
        ''' Caches its own delegate on first use.
        ''' </summary>
        Public Overloads Sub removeDesignMapAccessEntryAsync(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry, ByVal userState As Object)
            If (Me.removeDesignMapAccessEntryOperationCompleted Is Nothing) Then
                Me.removeDesignMapAccessEntryOperationCompleted = AddressOf Me.OnremoveDesignMapAccessEntryOperationCompleted
            End If
            Me.InvokeAsync("removeDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1}, Me.removeDesignMapAccessEntryOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises removeDesignMapAccessEntryCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnremoveDesignMapAccessEntryOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeDesignMapAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeDesignMapAccessEntryCompleted(Me, New removeDesignMapAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes a DesignMapLink object and returns the server's Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeDesignMapLink(ByVal DesignMapLink_1 As DesignMapLink) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The link object is the single RPC parameter.
            Dim results() As Object = Me.Invoke("removeDesignMapLink", New Object() {DesignMapLink_1})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Begin form of removeDesignMapLink.
        ''' </summary>
        Public Function BeginremoveDesignMapLink(ByVal DesignMapLink_1 As DesignMapLink, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeDesignMapLink", New Object() {DesignMapLink_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' A Nothing result becomes False.
        ''' </summary>
        Public Function EndremoveDesignMapLink(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub removeDesignMapLinkAsync(ByVal DesignMapLink_1 As DesignMapLink)
            Me.removeDesignMapLinkAsync(DesignMapLink_1, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the call with the lazily created removeDesignMapLinkOperationCompleted.
        ''' </summary>
        Public Overloads Sub removeDesignMapLinkAsync(ByVal DesignMapLink_1 As DesignMapLink, ByVal userState As Object)
            If (Me.removeDesignMapLinkOperationCompleted Is Nothing) Then
                Me.removeDesignMapLinkOperationCompleted = AddressOf Me.OnremoveDesignMapLinkOperationCompleted
            End If
            Me.InvokeAsync("removeDesignMapLink", New Object() {DesignMapLink_1}, Me.removeDesignMapLinkOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Wraps the outcome in removeDesignMapLinkCompletedEventArgs.
        ''' </summary>
        Private Sub OnremoveDesignMapLinkOperationCompleted(ByVal arg As Object)
            If (Not (Me.removeDesignMapLinkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent removeDesignMapLinkCompleted(Me, New removeDesignMapLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes two strings, one after the other. Their order in the argument array decides which
        ''' value reaches the server under which parameter.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Overloads Function removeDesignMapNode(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Elements 0 and 1 follow the parameter order String_1, String_2.
            Dim results() As Object = Me.Invoke("removeDesignMapNode", New Object() {String_1, String_2})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Both strings are captured for the request before this returns.
        ''' </summary>
        Public Function BeginremoveDesignMapNode(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("removeDesignMapNode", New Object() {String_1, String_2}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows any failure, then converts the result to Boolean, with Nothing becoming False.
        ''' </summary>
        Public Function EndremoveDesignMapNode(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Forwards with a Nothing userState, keeping the argument order.
        ''' </summary>
        Public Overloads Sub removeDesignMapNodeAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.removeDesignMapNodeAsync(String_1, String_2, Nothing)
        End Sub

        ''' <summary>
        ''' Creates removeDesignMapNodeOperationCompleted on first use, pointing at
        ''' OnremoveDesignMapNodeOperationCompleted.
        ''' </summary>
        Public Overloads Sub removeDesignMapNodeAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.removeDesignMapNodeOperationCompleted Is Nothing) Then
                Me.removeDesignMapNodeOperationCompleted = AddressOf Me.OnremoveDesignMapNodeOperationCompleted
            End If
            ' Sends the same two-element request as removeDesignMapNode without blocking the
            ' caller.
            Me.InvokeAsync("removeDesignMapNode", New Object() {String_1, String_2}, Me.removeDesignMapNodeOperationCompleted, userState)
        End Sub

    End Class

End Namespace
