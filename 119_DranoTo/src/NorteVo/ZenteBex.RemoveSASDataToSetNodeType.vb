' Part of a SOAP client proxy that calls RPC-style operations on a remote service, with one group
' of members per operation. Each operation can be called three ways: a blocking method that sends
' the request through Invoke and casts the first returned value, a Begin/End pair that splits the
' same call around an IAsyncResult, and an event-based Async pair. In the Async pair, a private
' handler wraps the InvokeCompletedEventArgs into the operation's own event arguments and raises
' its Completed event. Every path passes the operation name as a string and the arguments as an
' Object array in parameter order. The Async overloads share lazily created delegate fields with
' those private handlers.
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
        ''' Completion handler for removeRuleAssociation's event-based call. InvokeAsync calls it
        ''' once the reply arrives, the call fails or it is cancelled, and passes the outcome as an
        ''' Object.
        ''' </summary>
        Private Sub OnremoveRuleAssociationOperationCompleted(ByVal arg As Object)
            ' The event's backing field is Nothing while no handler is attached, so this check
            ' skips building arguments nobody would receive. Not binds looser than Is, so the test
            ' reads "backing field is not Nothing".
            If (Not (Me.removeRuleAssociationCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands its callback an InvokeCompletedEventArgs, which is why this
                ' narrowing cast from Object is expected to succeed.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results holds the decoded return values, Error the exception if the call failed,
                ' Cancelled whether CancelAsync stopped it, and UserState the caller's token, so
                ' subscribers can tell overlapping calls apart.
                RaiseEvent removeRuleAssociationCompleted(Me, New removeRuleAssociationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeSASData() As <System.Xml.Serialization.SoapElementAttribute("result")> SASSyncData
            ' Blocks until the reply arrives. New Object(-1) {} is a zero-length array: an upper
            ' bound of -1 gives a length of -1 + 1 = 0, matching an operation with no parameters.
            ' Invoke finds this method's SOAP metadata by the name string, so the string must stay
            ' equal to the method name.
            Dim results() As Object = Me.Invoke("removeSASData", New Object(-1) {})
            ' Invoke puts the return value first, followed by any out parameters. There are none
            ' here, so results(0) is the whole answer. A nil result casts to Nothing, and a value
            ' of another type makes CType throw InvalidCastException.
            Return CType(results(0),SASSyncData)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveSASData(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends the same request without blocking. The callback runs when the request
            ' finishes, and asyncState rides along on the returned IAsyncResult for the caller's
            ' own use.
            Return Me.BeginInvoke("removeSASData", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveSASData(ByVal asyncResult As System.IAsyncResult) As SASSyncData
            ' Waits if the request is still running, and rethrows any failure here rather than in
            ' the Begin call, such as a SOAP fault or a transport error. It must get the
            ' IAsyncResult that BeginremoveSASData returned.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unpacks the reply the same way as the blocking call, so both paths yield the same
            ' SASSyncData for the same reply.
            Return CType(results(0),SASSyncData)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeSASDataAsync()
            ' Nothing as userState suits callers that do not need to match a completion event to
            ' the request that caused it.
            Me.removeSASDataAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeSASDataAsync(ByVal userState As Object)
            ' The delegate is created on the first call and cached in this field, so later calls
            ' reuse one instance instead of allocating a new one each time.
            If (Me.removeSASDataOperationCompleted Is Nothing) Then
                ' Binding to the private handler puts every reply through one place that turns the
                ' generic completion data into the typed removeSASData event arguments.
                Me.removeSASDataOperationCompleted = AddressOf Me.OnremoveSASDataOperationCompleted
            End If
            ' Returns at once. The result arrives only through the removeSASDataCompleted event,
            ' and a failure is reported in the event arguments' Error instead of being thrown to
            ' this caller.
            Me.InvokeAsync("removeSASData", New Object(-1) {}, Me.removeSASDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when removeSASDataAsync's request ends, whether the request succeeded, failed or
        ''' was cancelled.
        ''' </summary>
        Private Sub OnremoveSASDataOperationCompleted(ByVal arg As Object)
            ' Without a subscriber the outcome is dropped, including any error, so a caller using
            ' removeSASDataAsync should attach a handler before the call.
            If (Not (Me.removeSASDataCompletedEvent) Is Nothing) Then
                ' The cast relies on InvokeAsync passing InvokeCompletedEventArgs as the single
                ' callback argument.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Me is the sender, so one handler attached to several proxy instances can tell
                ' which instance finished.
                RaiseEvent removeSASDataCompleted(Me, New removeSASDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeUser(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' String_1 is the only element of the argument array; the position of each element
            ' decides which SOAP parameter it fills.
            Dim results() As Object = Me.Invoke("removeUser", New Object() {String_1})
            ' CType from Object to Boolean turns a Nothing result into False rather than throwing,
            ' so False may mean either a false reply or no value at all.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveUser(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Uses the same name string and argument array as removeUser, so both paths send
            ' identical requests.
            Return Me.BeginInvoke("removeUser", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveUser(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Calling this before the request completes blocks the calling thread until it does.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Subject to the same Nothing-to-False conversion as the blocking removeUser.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeUserAsync(ByVal String_1 As String)
            ' Forwards to the overload below with no user token.
            Me.removeUserAsync(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeUserAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Checking the field first means the AddressOf delegate is built once per proxy
            ' instance, not once per call.
            If (Me.removeUserOperationCompleted Is Nothing) Then
                Me.removeUserOperationCompleted = AddressOf Me.OnremoveUserOperationCompleted
            End If
            ' The request goes out in the background; String_1 is read into the argument array
            ' now, so reassigning the variable afterwards does not change what is sent.
            Me.InvokeAsync("removeUser", New Object() {String_1}, Me.removeUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Shared by every removeUserAsync call on this instance; the UserState inside the argument
        ''' tells the calls apart.
        ''' </summary>
        Private Sub OnremoveUserOperationCompleted(ByVal arg As Object)
            ' Raising only when the backing field is set avoids creating the event-argument object
            ' for a call nobody listens to.
            If (Not (Me.removeUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes Results through untouched; the Boolean reply sits at index 0, as in the
                ' blocking call.
                RaiseEvent removeUserCompleted(Me, New removeUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function removeView(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Two strings go in declared order, String_1 first, so swapping them at a call site
            ' changes which SOAP parameter each fills.
            Dim results() As Object = Me.Invoke("removeView", New Object() {String_1, String_2})
            ' Boolean cast as in removeUser: a missing result reads as False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginremoveView(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' asyncState is not sent to the server; it stays with the IAsyncResult for the caller.
            Return Me.BeginInvoke("removeView", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndremoveView(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' The IAsyncResult ties this call to the request from BeginremoveView; one from
            ' another operation would not carry a removeView reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as the blocking path.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub removeViewAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' Shorthand for the three-argument overload with a Nothing user token.
            Me.removeViewAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub removeViewAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Lazy creation of the shared completion delegate for removeView.
            If (Me.removeViewOperationCompleted Is Nothing) Then
                Me.removeViewOperationCompleted = AddressOf Me.OnremoveViewOperationCompleted
            End If
            ' Both strings are boxed into the array at this point; the reply comes back through
            ' removeViewCompleted.
            Me.InvokeAsync("removeView", New Object() {String_1, String_2}, Me.removeViewOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the generic completion data for removeView into its typed event.
        ''' </summary>
        Private Sub OnremoveViewOperationCompleted(ByVal arg As Object)
            ' A missing subscriber means the call's result and any error are silently discarded.
            If (Not (Me.removeViewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed through so handlers can check them before reading
                ' the result.
                RaiseEvent removeViewCompleted(Me, New removeViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function revertToLastCommit(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' One string argument; the Boolean reply decides nothing here, it is only returned.
            Dim results() As Object = Me.Invoke("revertToLastCommit", New Object() {String_1})
            ' Nothing converts to False, as in the other Boolean operations.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginrevertToLastCommit(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begins revertToLastCommit without blocking the caller.
            Return Me.BeginInvoke("revertToLastCommit", New Object() {String_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndrevertToLastCommit(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Exceptions raised during the request surface here, not in BeginrevertToLastCommit.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Index 0 holds the return value because the operation has no out parameters.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub revertToLastCommitAsync(ByVal String_1 As String)
            ' No user token is attached to this request.
            Me.revertToLastCommitAsync(String_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub revertToLastCommitAsync(ByVal String_1 As String, ByVal userState As Object)
            ' Caches the completion delegate so repeated async calls share one instance.
            If (Me.revertToLastCommitOperationCompleted Is Nothing) Then
                Me.revertToLastCommitOperationCompleted = AddressOf Me.OnrevertToLastCommitOperationCompleted
            End If
            ' Completion is reported by revertToLastCommitCompleted; failures go into its Error.
            Me.InvokeAsync("revertToLastCommit", New Object() {String_1}, Me.revertToLastCommitOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the outcome of a revertToLastCommitAsync request.
        ''' </summary>
        Private Sub OnrevertToLastCommitOperationCompleted(ByVal arg As Object)
            ' Skips work when no handler is attached.
            If (Not (Me.revertToLastCommitCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed arguments carry the same four values the protocol supplied.
                RaiseEvent revertToLastCommitCompleted(Me, New revertToLastCommitCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function search(ByVal NodeSearchCriteria_1 As NodeSearchCriteria) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeSearchResults
            ' The criteria object is serialized with SOAP encoding as the single RPC parameter;
            ' the reply is deserialized into NodeSearchResults.
            Dim results() As Object = Me.Invoke("search", New Object() {NodeSearchCriteria_1})
            ' A reply whose result element is nil yields Nothing, so callers should check for it
            ' before use.
            Return CType(results(0),NodeSearchResults)
        End Function
        
        '''<remarks/>
        Public Function Beginsearch(ByVal NodeSearchCriteria_1 As NodeSearchCriteria, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the search in the background; the criteria object is captured in the argument
            ' array now.
            Return Me.BeginInvoke("search", New Object() {NodeSearchCriteria_1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function Endsearch(ByVal asyncResult As System.IAsyncResult) As NodeSearchResults
            ' Blocks until the search reply has arrived if it is still running.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast to NodeSearchResults as the blocking search.
            Return CType(results(0),NodeSearchResults)
        End Function
        
        '''<remarks/>
        Public Overloads Sub searchAsync(ByVal NodeSearchCriteria_1 As NodeSearchCriteria)
            ' Runs the event-based search with no user token.
            Me.searchAsync(NodeSearchCriteria_1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub searchAsync(ByVal NodeSearchCriteria_1 As NodeSearchCriteria, ByVal userState As Object)
            ' First use creates and stores the completion delegate for search.
            If (Me.searchOperationCompleted Is Nothing) Then
                Me.searchOperationCompleted = AddressOf Me.OnsearchOperationCompleted
            End If
            ' The NodeSearchResults reply arrives through searchCompleted.
            Me.InvokeAsync("search", New Object() {NodeSearchCriteria_1}, Me.searchOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the completed search into the typed searchCompleted event.
        ''' </summary>
        Private Sub OnsearchOperationCompleted(ByVal arg As Object)
            ' Nothing to raise without a subscriber; the result is dropped.
            If (Not (Me.searchCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results still holds the NodeSearchResults at index 0 for the event arguments to
                ' expose.
                RaiseEvent searchCompleted(Me, New searchCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function sendDocumentData(ByVal String_1 As String, <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")> ByVal arrayOfbyte_2 As Byte()) As <System.Xml.Serialization.SoapElementAttribute("result")> DocumentDataResponse
            ' The byte array is sent as base64Binary text, where every 3 bytes become 4
            ' characters; for example, 300 bytes travel as 400 characters, so request size grows
            ' by about a third.
            Dim results() As Object = Me.Invoke("sendDocumentData", New Object() {String_1, arrayOfbyte_2})
            ' The reply is cast to DocumentDataResponse; a nil result gives Nothing.
            Return CType(results(0),DocumentDataResponse)
        End Function
        
        '''<remarks/>
        Public Function BeginsendDocumentData(ByVal String_1 As String, ByVal arrayOfbyte_2 As Byte(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The array reference goes into the argument array and is serialized when the request
            ' is sent, so altering its contents before then can change what is sent.
            Return Me.BeginInvoke("sendDocumentData", New Object() {String_1, arrayOfbyte_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsendDocumentData(ByVal asyncResult As System.IAsyncResult) As DocumentDataResponse
            ' Any failure in sending the document is rethrown here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as the blocking call.
            Return CType(results(0),DocumentDataResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub sendDocumentDataAsync(ByVal String_1 As String, ByVal arrayOfbyte_2 As Byte())
            ' Forwards with no user token.
            Me.sendDocumentDataAsync(String_1, arrayOfbyte_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub sendDocumentDataAsync(ByVal String_1 As String, ByVal arrayOfbyte_2 As Byte(), ByVal userState As Object)
            ' Lazy creation of the sendDocumentData completion delegate.
            If (Me.sendDocumentDataOperationCompleted Is Nothing) Then
                Me.sendDocumentDataOperationCompleted = AddressOf Me.OnsendDocumentDataOperationCompleted
            End If
            ' Returns before the upload finishes; the response arrives through
            ' sendDocumentDataCompleted.
            Me.InvokeAsync("sendDocumentData", New Object() {String_1, arrayOfbyte_2}, Me.sendDocumentDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles the end of an async document send.
        ''' </summary>
        Private Sub OnsendDocumentDataOperationCompleted(ByVal arg As Object)
            ' Without a subscriber, a failed upload goes unnoticed.
            If (Not (Me.sendDocumentDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error carries any failure from the send, so handlers should test it before
                ' reading the response.
                RaiseEvent sendDocumentDataCompleted(Me, New sendDocumentDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setActionData(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> String
            ' Two strings in declared order; the reply is a string.
            Dim results() As Object = Me.Invoke("setActionData", New Object() {String_1, String_2})
            ' CType to String leaves a nil result as Nothing, which is distinct from an empty
            ' string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginsetActionData(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form of setActionData.
            Return Me.BeginInvoke("setActionData", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetActionData(ByVal asyncResult As System.IAsyncResult) As String
            ' Rethrows failures from the request, as the blocking call would.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Nothing stays Nothing in this cast.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setActionDataAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' No user token for this call.
            Me.setActionDataAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setActionDataAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Caches the setActionData completion delegate on first use.
            If (Me.setActionDataOperationCompleted Is Nothing) Then
                Me.setActionDataOperationCompleted = AddressOf Me.OnsetActionDataOperationCompleted
            End If
            ' The String reply comes back via setActionDataCompleted.
            Me.InvokeAsync("setActionData", New Object() {String_1, String_2}, Me.setActionDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps a finished setActionData request.
        ''' </summary>
        Private Sub OnsetActionDataOperationCompleted(ByVal arg As Object)
            ' Skipped when nothing subscribes.
            If (Not (Me.setActionDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the protocol's results and status on unchanged.
                RaiseEvent setActionDataCompleted(Me, New setActionDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setAutomaticRoot(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Sends both strings as the two RPC parameters in order.
            Dim results() As Object = Me.Invoke("setAutomaticRoot", New Object() {String_1, String_2})
            ' Boolean cast; no value reads as False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginsetAutomaticRoot(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begins setAutomaticRoot asynchronously.
            Return Me.BeginInvoke("setAutomaticRoot", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetAutomaticRoot(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Waits for and unpacks the setAutomaticRoot reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same Boolean conversion as the blocking call.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setAutomaticRootAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' Delegates to the overload taking a user token, passing Nothing.
            Me.setAutomaticRootAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setAutomaticRootAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' One delegate per proxy instance, created on the first call.
            If (Me.setAutomaticRootOperationCompleted Is Nothing) Then
                Me.setAutomaticRootOperationCompleted = AddressOf Me.OnsetAutomaticRootOperationCompleted
            End If
            ' The result is delivered by setAutomaticRootCompleted.
            Me.InvokeAsync("setAutomaticRoot", New Object() {String_1, String_2}, Me.setAutomaticRootOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts setAutomaticRoot's completion into its typed event.
        ''' </summary>
        Private Sub OnsetAutomaticRootOperationCompleted(ByVal arg As Object)
            ' No handler means no event arguments are built.
            If (Not (Me.setAutomaticRootCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers receive the result, error, cancel flag and token together.
                RaiseEvent setAutomaticRootCompleted(Me, New setAutomaticRootCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setCPMParent(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> CPMTreeNode
            ' The reply is deserialized as a CPMTreeNode object, not a status flag.
            Dim results() As Object = Me.Invoke("setCPMParent", New Object() {String_1, String_2})
            ' Nil results become Nothing after the cast.
            Return CType(results(0),CPMTreeNode)
        End Function
        
        '''<remarks/>
        Public Function BeginsetCPMParent(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts setCPMParent without blocking.
            Return Me.BeginInvoke("setCPMParent", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetCPMParent(ByVal asyncResult As System.IAsyncResult) As CPMTreeNode
            ' Blocks until done and rethrows failures from the request.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same CPMTreeNode cast as the blocking call.
            Return CType(results(0),CPMTreeNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setCPMParentAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' No user token.
            Me.setCPMParentAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setCPMParentAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Lazily builds the setCPMParent completion delegate.
            If (Me.setCPMParentOperationCompleted Is Nothing) Then
                Me.setCPMParentOperationCompleted = AddressOf Me.OnsetCPMParentOperationCompleted
            End If
            ' The CPMTreeNode reply arrives via setCPMParentCompleted.
            Me.InvokeAsync("setCPMParent", New Object() {String_1, String_2}, Me.setCPMParentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles a completed setCPMParent request.
        ''' </summary>
        Private Sub OnsetCPMParentOperationCompleted(ByVal arg As Object)
            ' Skipped without subscribers.
            If (Not (Me.setCPMParentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands the raw results to the typed setCPMParent arguments.
                RaiseEvent setCPMParentCompleted(Me, New setCPMParentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setContainerTreeNodeParent(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> ContainerTreeNode
            ' Two strings in order; the reply is a ContainerTreeNode.
            Dim results() As Object = Me.Invoke("setContainerTreeNodeParent", New Object() {String_1, String_2})
            ' A nil result gives Nothing.
            Return CType(results(0),ContainerTreeNode)
        End Function
        
        '''<remarks/>
        Public Function BeginsetContainerTreeNodeParent(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous start of setContainerTreeNodeParent.
            Return Me.BeginInvoke("setContainerTreeNodeParent", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetContainerTreeNodeParent(ByVal asyncResult As System.IAsyncResult) As ContainerTreeNode
            ' Collects the reply or rethrows its failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as the blocking form.
            Return CType(results(0),ContainerTreeNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setContainerTreeNodeParentAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' Passes Nothing as the user token.
            Me.setContainerTreeNodeParentAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setContainerTreeNodeParentAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Creates the completion delegate once and reuses it afterwards.
            If (Me.setContainerTreeNodeParentOperationCompleted Is Nothing) Then
                Me.setContainerTreeNodeParentOperationCompleted = AddressOf Me.OnsetContainerTreeNodeParentOperationCompleted
            End If
            ' Reply reported by setContainerTreeNodeParentCompleted.
            Me.InvokeAsync("setContainerTreeNodeParent", New Object() {String_1, String_2}, Me.setContainerTreeNodeParentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Typed completion for setContainerTreeNodeParent.
        ''' </summary>
        Private Sub OnsetContainerTreeNodeParentOperationCompleted(ByVal arg As Object)
            ' No event arguments are built when no handler is attached.
            If (Not (Me.setContainerTreeNodeParentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards all four completion values.
                RaiseEvent setContainerTreeNodeParentCompleted(Me, New setContainerTreeNodeParentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setDesignMapName(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Two strings; Boolean reply.
            Dim results() As Object = Me.Invoke("setDesignMapName", New Object() {String_1, String_2})
            ' False also results from a missing value.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginsetDesignMapName(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking setDesignMapName.
            Return Me.BeginInvoke("setDesignMapName", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetDesignMapName(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Must receive the IAsyncResult that BeginsetDesignMapName returned.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as the blocking form.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setDesignMapNameAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' No user token.
            Me.setDesignMapNameAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setDesignMapNameAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Lazy delegate creation for setDesignMapName.
            If (Me.setDesignMapNameOperationCompleted Is Nothing) Then
                Me.setDesignMapNameOperationCompleted = AddressOf Me.OnsetDesignMapNameOperationCompleted
            End If
            ' Result delivered via setDesignMapNameCompleted.
            Me.InvokeAsync("setDesignMapName", New Object() {String_1, String_2}, Me.setDesignMapNameOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps setDesignMapName's completion.
        ''' </summary>
        Private Sub OnsetDesignMapNameOperationCompleted(ByVal arg As Object)
            ' Dropped without subscribers.
            If (Not (Me.setDesignMapNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes status and results through.
                RaiseEvent setDesignMapNameCompleted(Me, New setDesignMapNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setNamingScheme(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Document
            ' The reply is deserialized as a Document object.
            Dim results() As Object = Me.Invoke("setNamingScheme", New Object() {String_1, String_2})
            ' Nothing when the result element is nil.
            Return CType(results(0),Document)
        End Function
        
        '''<remarks/>
        Public Function BeginsetNamingScheme(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts setNamingScheme asynchronously.
            Return Me.BeginInvoke("setNamingScheme", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetNamingScheme(ByVal asyncResult As System.IAsyncResult) As Document
            ' Returns the Document or rethrows the request's failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as the blocking call.
            Return CType(results(0),Document)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setNamingSchemeAsync(ByVal String_1 As String, ByVal String_2 As String)
            ' No user token.
            Me.setNamingSchemeAsync(String_1, String_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setNamingSchemeAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Caches the setNamingScheme completion delegate.
            If (Me.setNamingSchemeOperationCompleted Is Nothing) Then
                Me.setNamingSchemeOperationCompleted = AddressOf Me.OnsetNamingSchemeOperationCompleted
            End If
            ' The Document arrives via setNamingSchemeCompleted.
            Me.InvokeAsync("setNamingScheme", New Object() {String_1, String_2}, Me.setNamingSchemeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion wrapper for setNamingScheme.
        ''' </summary>
        Private Sub OnsetNamingSchemeOperationCompleted(ByVal arg As Object)
            ' Skipped when nothing listens.
            If (Not (Me.setNamingSchemeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the Document result and status values.
                RaiseEvent setNamingSchemeCompleted(Me, New setNamingSchemeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setNodeRevision(ByVal String_1 As String, ByVal long_2 As Long) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' long_2 is boxed into the Object array and sent as a 64-bit integer, so any Long
            ' value, negative ones included, passes unchanged.
            Dim results() As Object = Me.Invoke("setNodeRevision", New Object() {String_1, long_2})
            ' Boolean cast; Nothing reads as False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginsetNodeRevision(ByVal String_1 As String, ByVal long_2 As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking form; the Long is boxed here in the same way.
            Return Me.BeginInvoke("setNodeRevision", New Object() {String_1, long_2}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetNodeRevision(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Waits for the setNodeRevision reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same Boolean conversion as the blocking call.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setNodeRevisionAsync(ByVal String_1 As String, ByVal long_2 As Long)
            ' No user token.
            Me.setNodeRevisionAsync(String_1, long_2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setNodeRevisionAsync(ByVal String_1 As String, ByVal long_2 As Long, ByVal userState As Object)
            ' One completion delegate per instance.
            If (Me.setNodeRevisionOperationCompleted Is Nothing) Then
                Me.setNodeRevisionOperationCompleted = AddressOf Me.OnsetNodeRevisionOperationCompleted
            End If
            ' Result via setNodeRevisionCompleted.
            Me.InvokeAsync("setNodeRevision", New Object() {String_1, long_2}, Me.setNodeRevisionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Typed completion for setNodeRevision.
        ''' </summary>
        Private Sub OnsetNodeRevisionOperationCompleted(ByVal arg As Object)
            ' Skipped without a handler.
            If (Not (Me.setNodeRevisionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Carries the Boolean result and status to subscribers.
                RaiseEvent setNodeRevisionCompleted(Me, New setNodeRevisionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function setNodeType(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Three strings fill the three RPC parameters in declared order; a mix-up between them
            ' at a call site is not caught here.
            Dim results() As Object = Me.Invoke("setNodeType", New Object() {String_1, String_2, String_3})
            ' Nothing converts to False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginsetNodeType(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Asynchronous setNodeType with the same three arguments in order.
            Return Me.BeginInvoke("setNodeType", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsetNodeType(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Collects the reply or rethrows its failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same cast as the blocking form.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub setNodeTypeAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            ' Forwards with a Nothing user token.
            Me.setNodeTypeAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub setNodeTypeAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' Lazy creation of the setNodeType completion delegate.
            If (Me.setNodeTypeOperationCompleted Is Nothing) Then
                Me.setNodeTypeOperationCompleted = AddressOf Me.OnsetNodeTypeOperationCompleted
            End If
            ' Result reported through setNodeTypeCompleted.
            Me.InvokeAsync("setNodeType", New Object() {String_1, String_2, String_3}, Me.setNodeTypeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps setNodeType's completion into its typed event.
        ''' </summary>
        Private Sub OnsetNodeTypeOperationCompleted(ByVal arg As Object)
            ' No subscriber, no event.
            If (Not (Me.setNodeTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers receive the Boolean result together with the error, cancel flag and
                ' user token.
                RaiseEvent setNodeTypeCompleted(Me, New setNodeTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
