' Client-side SOAP proxy calls for remote RPC-style operations that return container tree nodes,
' design maps with their access entries, links and node revisions, design views, document edit
' info, a knowledge store, a document and document attribute types. A remote operation can have up
' to four forms: a blocking call through Invoke, a Begin/End pair through BeginInvoke and
' EndInvoke, and an event-based Async overload pair through InvokeAsync. The Async form gives the
' base class a cached completion delegate. That delegate later wraps the base class's
' InvokeCompletedEventArgs in a per-operation event-args object and raises the matching Completed
' event. Each operation name passed as a string must equal the name of the method carrying the
' SoapRpcMethod attribute, because the base class finds the call's metadata by that name.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Starts getContainerTreeFolders without blocking and returns at once; the result arrives
        ''' later through getContainerTreeFoldersCompleted. The base class needs a distinct
        ''' userState for each call still running, so using one object, including Nothing, for two
        ''' overlapping calls makes the second start throw.
        ''' </summary>
        Public Overloads Sub getContainerTreeFoldersAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' Creates the completion delegate on first use only and keeps it in the field, so
            ' later calls reuse the same instance instead of allocating a new one each time.
            If (Me.getContainerTreeFoldersOperationCompleted Is Nothing) Then
                Me.getContainerTreeFoldersOperationCompleted = AddressOf Me.OngetContainerTreeFoldersOperationCompleted
            End If
            ' The two strings go out as positional RPC parameters in this order. InvokeAsync
            ' captures the caller's synchronization context, so the completion delegate is posted
            ' back there, for example to a UI thread, rather than run on a network thread.
            Me.InvokeAsync("getContainerTreeFolders", New Object() {String_1, String_2}, Me.getContainerTreeFoldersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for getContainerTreeFolders, run by the base class with an
        ''' InvokeCompletedEventArgs passed as Object, hence the cast below.
        ''' </summary>
        Private Sub OngetContainerTreeFoldersOperationCompleted(ByVal arg As Object)
            ' Tests the hidden delegate field that VB keeps for the event, so no event-args object
            ' is built when nobody has subscribed; in that case the outcome, including any error,
            ' is simply dropped.
            If (Not (Me.getContainerTreeFoldersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results holds the decoded response values, Error the exception if the call
                ' failed, and Cancelled whether CancelAsync stopped it; passing all four on lets a
                ' handler tell success, failure and cancellation apart.
                RaiseEvent getContainerTreeFoldersCompleted(Me, New getContainerTreeFoldersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' RPC encoding with an empty SOAPAction header, and the same namespace for request and
        ''' response, so the reply's wrapper element is read in that namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getContainerTreeNodeContent(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> ContainerTreeNode()
            ' Invoke blocks until the reply is parsed and returns the return value plus any out
            ' values as an array. This method has no out values, so index 0 is the return value
            ' read from the element named result. A SOAP fault is thrown here as an exception, not
            ' returned.
            Dim results() As Object = Me.Invoke("getContainerTreeNodeContent", New Object() {String_1, String_2})
            ' Casting a null element yields Nothing, so a missing or nil result comes back as
            ' Nothing rather than an empty array; callers should handle both.
            Return CType(results(0),ContainerTreeNode())
        End Function
        
        ''' <summary>
        ''' Begin half of the callback pattern. The returned IAsyncResult must be handed to
        ''' EndgetContainerTreeNodeContent, which is where the result and any failure are collected;
        ''' asyncState comes back unchanged as IAsyncResult.AsyncState.
        ''' </summary>
        Public Function BegingetContainerTreeNodeContent(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getContainerTreeNodeContent", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        Public Function EndgetContainerTreeNodeContent(ByVal asyncResult As System.IAsyncResult) As ContainerTreeNode()
            ' EndInvoke waits if the call is still running and rethrows any error from it, so the
            ' cast below runs only after a successful reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContainerTreeNode())
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so two overlapping calls made through this overload share
        ''' the same state and the base class rejects the second one.
        ''' </summary>
        Public Overloads Sub getContainerTreeNodeContentAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getContainerTreeNodeContentAsync(String_1, String_2, Nothing)
        End Sub
        
        Public Overloads Sub getContainerTreeNodeContentAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.getContainerTreeNodeContentOperationCompleted Is Nothing) Then
                Me.getContainerTreeNodeContentOperationCompleted = AddressOf Me.OngetContainerTreeNodeContentOperationCompleted
            End If
            ' The delegate is the field cached just above; the same userState later reaches the
            ' handler inside the event args, which is how a caller matches a reply to its request.
            Me.InvokeAsync("getContainerTreeNodeContent", New Object() {String_1, String_2}, Me.getContainerTreeNodeContentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once per completed getContainerTreeNodeContent call and builds a fresh event-args
        ''' object each time, so handlers never see another call's data.
        ''' </summary>
        Private Sub OngetContainerTreeNodeContentOperationCompleted(ByVal arg As Object)
            If (Not (Me.getContainerTreeNodeContentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event args get the raw Results array; reading the typed result is left to
                ' getContainerTreeNodeContentCompletedEventArgs.
                RaiseEvent getContainerTreeNodeContentCompleted(Me, New getContainerTreeNodeContentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same two-string RPC shape and shared namespace as getContainerTreeNodeContent, but the
        ''' reply's result element is read as one DesignMap rather than an array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getDesignMap(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            Dim results() As Object = Me.Invoke("getDesignMap", New Object() {String_1, String_2})
            ' A nil result gives Nothing here, which callers must tell apart from a populated
            ' DesignMap.
            Return CType(results(0),DesignMap)
        End Function
        
        ''' <summary>
        ''' The argument array must list the same values in the same order as the blocking
        ''' getDesignMap, since the base class maps them to SOAP parameters by position.
        ''' </summary>
        Public Function BegingetDesignMap(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignMap", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must get the IAsyncResult returned by BegingetDesignMap; the base class ties the reply
        ''' to that object, and a failed call is rethrown here.
        ''' </summary>
        Public Function EndgetDesignMap(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState; overlapping calls should use the three-argument
        ''' overload with distinct state objects.
        ''' </summary>
        Public Overloads Sub getDesignMapAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getDesignMapAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDesignMap and reports through getDesignMapCompleted; the delegate is created
        ''' lazily so repeated calls do not build new ones.
        ''' </summary>
        Public Overloads Sub getDesignMapAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.getDesignMapOperationCompleted Is Nothing) Then
                Me.getDesignMapOperationCompleted = AddressOf Me.OngetDesignMapOperationCompleted
            End If
            Me.InvokeAsync("getDesignMap", New Object() {String_1, String_2}, Me.getDesignMapOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Skips building event args when getDesignMapCompleted has no subscribers; otherwise it
        ''' forwards the outcome, including any error, to them.
        ''' </summary>
        Private Sub OngetDesignMapOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapCompleted(Me, New getDesignMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' From here on the response namespace differs from the request namespace. It is one string
        ''' written as two literals joined with &amp; across a line continuation; the reply is read
        ''' in that namespace, so both pieces must stay exactly as written.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapAccessEntries(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapAccessEntry()
            ' New Object() {String_1} sends exactly one parameter; its length and order must match
            ' this method's single parameter, since the base class matches them by position.
            Dim results() As Object = Me.Invoke("getDesignMapAccessEntries", New Object() {String_1})
            ' The result element is read as an array of DesignMapAccessEntry; a nil result gives
            ' Nothing, not a zero-length array.
            Return CType(results(0),DesignMapAccessEntry())
        End Function
        
        Public Function BegingetDesignMapAccessEntries(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Carries the single argument in the same one-element array as the blocking call, so a
            ' change to one form must be mirrored in the other.
            Return Me.BeginInvoke("getDesignMapAccessEntries", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDesignMapAccessEntries(ByVal asyncResult As System.IAsyncResult) As DesignMapAccessEntry()
            ' Rethrows any failure from the call started by BegingetDesignMapAccessEntries before
            ' the result is cast.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapAccessEntry())
        End Function
        
        ''' <summary>
        ''' One-argument convenience form; because userState is Nothing, calls made through it must
        ''' not overlap.
        ''' </summary>
        Public Overloads Sub getDesignMapAccessEntriesAsync(ByVal String_1 As String)
            Me.getDesignMapAccessEntriesAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDesignMapAccessEntries and later raises getDesignMapAccessEntriesCompleted on
        ''' the caller's captured context.
        ''' </summary>
        Public Overloads Sub getDesignMapAccessEntriesAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignMapAccessEntriesOperationCompleted Is Nothing) Then
                Me.getDesignMapAccessEntriesOperationCompleted = AddressOf Me.OngetDesignMapAccessEntriesOperationCompleted
            End If
            Me.InvokeAsync("getDesignMapAccessEntries", New Object() {String_1}, Me.getDesignMapAccessEntriesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Casts the boxed argument back to InvokeCompletedEventArgs and, when handlers exist,
        ''' passes its four parts on unchanged.
        ''' </summary>
        Private Sub OngetDesignMapAccessEntriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapAccessEntriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapAccessEntriesCompleted(Me, New getDesignMapAccessEntriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Two strings in, one DesignMapAccessEntry out, with the same split response namespace as
        ''' the array form above.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapAccessEntry(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapAccessEntry
            ' The two strings are sent in this order as the first and second RPC parameters;
            ' swapping them would send each value under the other parameter.
            Dim results() As Object = Me.Invoke("getDesignMapAccessEntry", New Object() {String_1, String_2})
            Return CType(results(0),DesignMapAccessEntry)
        End Function
        
        ''' <summary>
        ''' Begin form of getDesignMapAccessEntry; the two strings must stay in the same order as
        ''' the blocking call.
        ''' </summary>
        Public Function BegingetDesignMapAccessEntry(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignMapAccessEntry", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Collects the single entry and rethrows any error raised during the call.
        ''' </summary>
        Public Function EndgetDesignMapAccessEntry(ByVal asyncResult As System.IAsyncResult) As DesignMapAccessEntry
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapAccessEntry)
        End Function
        
        ''' <summary>
        ''' Delegates to the userState overload with Nothing; only one such call may be outstanding
        ''' at a time.
        ''' </summary>
        Public Overloads Sub getDesignMapAccessEntryAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getDesignMapAccessEntryAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily binds OngetDesignMapAccessEntryOperationCompleted, then starts the non-blocking
        ''' call with the caller's state.
        ''' </summary>
        Public Overloads Sub getDesignMapAccessEntryAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.getDesignMapAccessEntryOperationCompleted Is Nothing) Then
                Me.getDesignMapAccessEntryOperationCompleted = AddressOf Me.OngetDesignMapAccessEntryOperationCompleted
            End If
            Me.InvokeAsync("getDesignMapAccessEntry", New Object() {String_1, String_2}, Me.getDesignMapAccessEntryOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises getDesignMapAccessEntryCompleted only when subscribers exist, so unobserved
        ''' failures are dropped silently.
        ''' </summary>
        Private Sub OngetDesignMapAccessEntryOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapAccessEntryCompleted(Me, New getDesignMapAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Looks up one DesignMap from a single string, unlike getDesignMap, which sends two
        ''' strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapByID(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' The operation name must match this method's name for the base class to find its RPC
            ' metadata.
            Dim results() As Object = Me.Invoke("getDesignMapByID", New Object() {String_1})
            Return CType(results(0),DesignMap)
        End Function
        
        ''' <summary>
        ''' Begin form of getDesignMapByID; asyncState is returned untouched as
        ''' IAsyncResult.AsyncState for the callback's use.
        ''' </summary>
        Public Function BegingetDesignMapByID(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignMapByID", New Object() {String_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a BegingetDesignMapByID call; calling it twice with the same IAsyncResult is
        ''' not supported by the base class.
        ''' </summary>
        Public Function EndgetDesignMapByID(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function
        
        Public Overloads Sub getDesignMapByIDAsync(ByVal String_1 As String)
            Me.getDesignMapByIDAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Non-blocking form of getDesignMapByID; its result comes back through
        ''' getDesignMapByIDCompleted together with the supplied userState.
        ''' </summary>
        Public Overloads Sub getDesignMapByIDAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignMapByIDOperationCompleted Is Nothing) Then
                Me.getDesignMapByIDOperationCompleted = AddressOf Me.OngetDesignMapByIDOperationCompleted
            End If
            Me.InvokeAsync("getDesignMapByID", New Object() {String_1}, Me.getDesignMapByIDOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data in getDesignMapByIDCompletedEventArgs for subscribers.
        ''' </summary>
        Private Sub OngetDesignMapByIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapByIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapByIDCompleted(Me, New getDesignMapByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One string in, an array of DesignMapLink out, read from the element named result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapLinks(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapLink()
            ' The single argument travels as a one-element parameter array; a Nothing string is
            ' still sent as that one parameter.
            Dim results() As Object = Me.Invoke("getDesignMapLinks", New Object() {String_1})
            Return CType(results(0),DesignMapLink())
        End Function
        
        Public Function BegingetDesignMapLinks(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of getDesignMapLinks; finish it with EndgetDesignMapLinks to get the
            ' links or the failure.
            Return Me.BeginInvoke("getDesignMapLinks", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDesignMapLinks(ByVal asyncResult As System.IAsyncResult) As DesignMapLink()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapLink())
        End Function
        
        Public Overloads Sub getDesignMapLinksAsync(ByVal String_1 As String)
            Me.getDesignMapLinksAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDesignMapLinks without blocking; the cached delegate routes completion to
        ''' OngetDesignMapLinksOperationCompleted.
        ''' </summary>
        Public Overloads Sub getDesignMapLinksAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignMapLinksOperationCompleted Is Nothing) Then
                Me.getDesignMapLinksOperationCompleted = AddressOf Me.OngetDesignMapLinksOperationCompleted
            End If
            Me.InvokeAsync("getDesignMapLinks", New Object() {String_1}, Me.getDesignMapLinksOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDesignMapLinksOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapLinksCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapLinksCompleted(Me, New getDesignMapLinksCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns an array of DesignMapNodeRevision for one string argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapNodeRevisions(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNodeRevision()
            Dim results() As Object = Me.Invoke("getDesignMapNodeRevisions", New Object() {String_1})
            Return CType(results(0),DesignMapNodeRevision())
        End Function
        
        ''' <summary>
        ''' Begin form; the callback runs when the reply arrives, and EndgetDesignMapNodeRevisions
        ''' must still be called to get the revisions.
        ''' </summary>
        Public Function BegingetDesignMapNodeRevisions(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignMapNodeRevisions", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDesignMapNodeRevisions(ByVal asyncResult As System.IAsyncResult) As DesignMapNodeRevision()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNodeRevision())
        End Function
        
        Public Overloads Sub getDesignMapNodeRevisionsAsync(ByVal String_1 As String)
            Me.getDesignMapNodeRevisionsAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form of getDesignMapNodeRevisions; passing a distinct userState per call
        ''' allows several to overlap.
        ''' </summary>
        Public Overloads Sub getDesignMapNodeRevisionsAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignMapNodeRevisionsOperationCompleted Is Nothing) Then
                Me.getDesignMapNodeRevisionsOperationCompleted = AddressOf Me.OngetDesignMapNodeRevisionsOperationCompleted
            End If
            Me.InvokeAsync("getDesignMapNodeRevisions", New Object() {String_1}, Me.getDesignMapNodeRevisionsOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDesignMapNodeRevisionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapNodeRevisionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapNodeRevisionsCompleted(Me, New getDesignMapNodeRevisionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns an array of DesignMap for one string argument; the methods below share this
        ''' argument and return shape but call other remote operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMaps(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap()
            Dim results() As Object = Me.Invoke("getDesignMaps", New Object() {String_1})
            Return CType(results(0),DesignMap())
        End Function
        
        ''' <summary>
        ''' Begin form of getDesignMaps, mirroring the blocking call's one-element argument array.
        ''' </summary>
        Public Function BegingetDesignMaps(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignMaps", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDesignMaps(ByVal asyncResult As System.IAsyncResult) As DesignMap()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap())
        End Function
        
        Public Overloads Sub getDesignMapsAsync(ByVal String_1 As String)
            Me.getDesignMapsAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDesignMaps; its result and any error reach getDesignMapsCompleted handlers on
        ''' the captured context.
        ''' </summary>
        Public Overloads Sub getDesignMapsAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignMapsOperationCompleted Is Nothing) Then
                Me.getDesignMapsOperationCompleted = AddressOf Me.OngetDesignMapsOperationCompleted
            End If
            Me.InvokeAsync("getDesignMaps", New Object() {String_1}, Me.getDesignMapsOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDesignMapsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapsCompleted(Me, New getDesignMapsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking form of getDesignMapsForNode; its Begin, End and Async forms follow the two
        ''' methods below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapsForNode(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap()
            Dim results() As Object = Me.Invoke("getDesignMapsForNode", New Object() {String_1})
            Return CType(results(0),DesignMap())
        End Function
        
        ''' <summary>
        ''' Blocking call to getDesignMapsIAffect, with the same one-string-in, DesignMap-array-out
        ''' shape as its neighbours.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapsIAffect(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap()
            Dim results() As Object = Me.Invoke("getDesignMapsIAffect", New Object() {String_1})
            Return CType(results(0),DesignMap())
        End Function
        
        ''' <summary>
        ''' Blocking call to getDesignMapsAffectMe; a remote fault is thrown from Invoke as with the
        ''' other blocking calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignMapsAffectMe(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap()
            Dim results() As Object = Me.Invoke("getDesignMapsAffectMe", New Object() {String_1})
            Return CType(results(0),DesignMap())
        End Function
        
        ''' <summary>
        ''' Although it follows two other methods, this pair belongs to getDesignMapsForNode, as the
        ''' operation name string shows.
        ''' </summary>
        Public Function BegingetDesignMapsForNode(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignMapsForNode", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDesignMapsForNode(ByVal asyncResult As System.IAsyncResult) As DesignMap()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap())
        End Function
        
        Public Overloads Sub getDesignMapsForNodeAsync(ByVal String_1 As String)
            Me.getDesignMapsForNodeAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDesignMapsForNode and reports through getDesignMapsForNodeCompleted; the
        ''' delegate field is filled on first use.
        ''' </summary>
        Public Overloads Sub getDesignMapsForNodeAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignMapsForNodeOperationCompleted Is Nothing) Then
                Me.getDesignMapsForNodeOperationCompleted = AddressOf Me.OngetDesignMapsForNodeOperationCompleted
            End If
            Me.InvokeAsync("getDesignMapsForNode", New Object() {String_1}, Me.getDesignMapsForNodeOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDesignMapsForNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignMapsForNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignMapsForNodeCompleted(Me, New getDesignMapsForNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns an array of DesignView for one string argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDesignViewsForNode(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignView()
            Dim results() As Object = Me.Invoke("getDesignViewsForNode", New Object() {String_1})
            Return CType(results(0),DesignView())
        End Function
        
        ''' <summary>
        ''' Begin form of getDesignViewsForNode; EndgetDesignViewsForNode collects the views or
        ''' rethrows the failure.
        ''' </summary>
        Public Function BegingetDesignViewsForNode(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDesignViewsForNode", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDesignViewsForNode(ByVal asyncResult As System.IAsyncResult) As DesignView()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignView())
        End Function
        
        Public Overloads Sub getDesignViewsForNodeAsync(ByVal String_1 As String)
            Me.getDesignViewsForNodeAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Non-blocking getDesignViewsForNode; a distinct userState per overlapping call is needed.
        ''' </summary>
        Public Overloads Sub getDesignViewsForNodeAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDesignViewsForNodeOperationCompleted Is Nothing) Then
                Me.getDesignViewsForNodeOperationCompleted = AddressOf Me.OngetDesignViewsForNodeOperationCompleted
            End If
            Me.InvokeAsync("getDesignViewsForNode", New Object() {String_1}, Me.getDesignViewsForNodeOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDesignViewsForNodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDesignViewsForNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDesignViewsForNodeCompleted(Me, New getDesignViewsForNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns an array of DocEditInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDocsEditInfo() As <System.Xml.Serialization.SoapElementAttribute("result")> DocEditInfo()
            ' New Object(-1) {} builds a zero-length array, since -1 is the upper bound, which is
            ' how an operation with no parameters is invoked.
            Dim results() As Object = Me.Invoke("getDocsEditInfo", New Object(-1) {})
            Return CType(results(0),DocEditInfo())
        End Function
        
        Public Function BegingetDocsEditInfo(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Also sends the zero-length argument array, so the only inputs are the callback and
            ' the state.
            Return Me.BeginInvoke("getDocsEditInfo", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndgetDocsEditInfo(ByVal asyncResult As System.IAsyncResult) As DocEditInfo()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DocEditInfo())
        End Function
        
        ''' <summary>
        ''' With no parameters, the Nothing userState is the only thing forwarded, so calls through
        ''' this overload must not overlap.
        ''' </summary>
        Public Overloads Sub getDocsEditInfoAsync()
            Me.getDocsEditInfoAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDocsEditInfo with an empty argument array; completion goes to
        ''' getDocsEditInfoCompleted.
        ''' </summary>
        Public Overloads Sub getDocsEditInfoAsync(ByVal userState As Object)
            If (Me.getDocsEditInfoOperationCompleted Is Nothing) Then
                Me.getDocsEditInfoOperationCompleted = AddressOf Me.OngetDocsEditInfoOperationCompleted
            End If
            Me.InvokeAsync("getDocsEditInfo", New Object(-1) {}, Me.getDocsEditInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDocsEditInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDocsEditInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDocsEditInfoCompleted(Me, New getDocsEditInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns one KnowledgeStore for a single string argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getKnowledgeStore(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> KnowledgeStore
            Dim results() As Object = Me.Invoke("getKnowledgeStore", New Object() {String_1})
            Return CType(results(0),KnowledgeStore)
        End Function
        
        ''' <summary>
        ''' Begin form of getKnowledgeStore; EndgetKnowledgeStore must get this exact IAsyncResult.
        ''' </summary>
        Public Function BegingetKnowledgeStore(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getKnowledgeStore", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetKnowledgeStore(ByVal asyncResult As System.IAsyncResult) As KnowledgeStore
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),KnowledgeStore)
        End Function
        
        Public Overloads Sub getKnowledgeStoreAsync(ByVal String_1 As String)
            Me.getKnowledgeStoreAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Non-blocking getKnowledgeStore; getKnowledgeStoreCompleted handlers receive the outcome
        ''' along with the userState.
        ''' </summary>
        Public Overloads Sub getKnowledgeStoreAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getKnowledgeStoreOperationCompleted Is Nothing) Then
                Me.getKnowledgeStoreOperationCompleted = AddressOf Me.OngetKnowledgeStoreOperationCompleted
            End If
            Me.InvokeAsync("getKnowledgeStore", New Object() {String_1}, Me.getKnowledgeStoreOperationCompleted, userState)
        End Sub
        
        Private Sub OngetKnowledgeStoreOperationCompleted(ByVal arg As Object)
            If (Not (Me.getKnowledgeStoreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getKnowledgeStoreCompleted(Me, New getKnowledgeStoreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns one Document for a single string argument; a nil reply gives Nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDocument(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Document
            Dim results() As Object = Me.Invoke("getDocument", New Object() {String_1})
            Return CType(results(0),Document)
        End Function
        
        ''' <summary>
        ''' Begin form of getDocument; the callback may run on a worker thread, unlike the Async
        ''' form's context-posted completion.
        ''' </summary>
        Public Function BegingetDocument(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDocument", New Object() {String_1}, callback, asyncState)
        End Function
        
        Public Function EndgetDocument(ByVal asyncResult As System.IAsyncResult) As Document
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Document)
        End Function
        
        Public Overloads Sub getDocumentAsync(ByVal String_1 As String)
            Me.getDocumentAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts getDocument and later raises getDocumentCompleted through the lazily created
        ''' delegate.
        ''' </summary>
        Public Overloads Sub getDocumentAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getDocumentOperationCompleted Is Nothing) Then
                Me.getDocumentOperationCompleted = AddressOf Me.OngetDocumentOperationCompleted
            End If
            Me.InvokeAsync("getDocument", New Object() {String_1}, Me.getDocumentOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDocumentOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDocumentCompleted(Me, New getDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns an array of DocumentAttributeType, using the same
        ''' zero-length argument array as getDocsEditInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:KNS"& _ 
            "ervice")>  _
        Public Function getDocumentAttributeTypes() As <System.Xml.Serialization.SoapElementAttribute("result")> DocumentAttributeType()
            Dim results() As Object = Me.Invoke("getDocumentAttributeTypes", New Object(-1) {})
            Return CType(results(0),DocumentAttributeType())
        End Function
        
        ''' <summary>
        ''' Begin form with no call parameters, only the callback and state.
        ''' </summary>
        Public Function BegingetDocumentAttributeTypes(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDocumentAttributeTypes", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Rethrows any failure from the call started by BegingetDocumentAttributeTypes, then casts
        ''' the first result to the attribute type array.
        ''' </summary>
        Public Function EndgetDocumentAttributeTypes(ByVal asyncResult As System.IAsyncResult) As DocumentAttributeType()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DocumentAttributeType())
        End Function
        
        ''' <summary>
        ''' Forwards to the overload that takes a userState, passing Nothing; overlapping calls made
        ''' through this form share that state.
        ''' </summary>
        Public Overloads Sub getDocumentAttributeTypesAsync()
            Me.getDocumentAttributeTypesAsync(Nothing)
        End Sub
        
    End Class
    
End Namespace
