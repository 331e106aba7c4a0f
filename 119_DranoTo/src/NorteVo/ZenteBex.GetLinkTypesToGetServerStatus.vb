' Client-side calls to a SOAP service over HTTP, with each remote operation offered in up to three
' styles that all go through the SoapHttpClientProtocol base: a blocking call via Invoke, a
' Begin/End pair via BeginInvoke and EndInvoke, and an event-based call via InvokeAsync. Every
' style passes the operation name and an Object array of arguments in parameter order, and reads
' the return value from element 0 of the result array. For the event-based style, each operation
' keeps one lazily created callback field per instance. That callback unpacks the base class's
' InvokeCompletedEventArgs into an operation-specific args object and raises the matching
' Completed event. The Begin/End and event variants carry no SOAP attributes of their own, so they
' depend on the attributed blocking method that shares their operation name.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo

    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol


        ''' <summary>
        ''' Convenience overload that starts getLinkLogs with Nothing as the user state, so the
        ''' completion event reports UserState as Nothing and CancelAsync has no state object of its
        ''' own to target this call.
        ''' </summary>
        Public Overloads Sub getLinkLogsAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getLinkLogsAsync(String_1, String_2, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based start of getLinkLogs. It returns at once, and the outcome arrives later
        ''' through getLinkLogsCompleted on the synchronization context that was current when this
        ''' method ran, for example the UI thread of a forms application. Giving each outstanding
        ''' call a distinct userState is what lets CancelAsync pick one out and lets a handler tell
        ''' overlapping calls apart.
        ''' </summary>
        Public Overloads Sub getLinkLogsAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            ' The callback delegate is built on the first call and then reused. As a result, every
            ' getLinkLogs completion on this instance goes through the same handler method.
            If (Me.getLinkLogsOperationCompleted Is Nothing) Then
                Me.getLinkLogsOperationCompleted = AddressOf Me.OngetLinkLogsOperationCompleted
            End If
            ' Arguments are packed in the remote operation's parameter order. Swapping String_1
            ' and String_2 here would still compile but would send each value in the other's
            ' position.
            Me.InvokeAsync("getLinkLogs", New Object() {String_1, String_2}, Me.getLinkLogsOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback handed to InvokeAsync. Its arg carries the raw result array, any
        ''' exception, the cancelled flag and the caller's userState.
        ''' </summary>
        Private Sub OngetLinkLogsOperationCompleted(ByVal arg As Object)
            ' getLinkLogsCompletedEvent is the hidden backing field that VB creates for the
            ' getLinkLogsCompleted event, and it is Nothing while no handler is attached. In that
            ' case the outcome, including any error, is not reported anywhere.
            If (Not (Me.getLinkLogsCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs here. Any other object would
                ' make this cast throw InvalidCastException.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled travel next to Results, so a handler can tell a failed or
                ' cancelled call from a successful one before it uses the result.
                RaiseEvent getLinkLogsCompleted(Me, New getLinkLogsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' RPC-style SOAP binding with an empty SOAPAction, with request and response elements
        ''' qualified by the given namespace. The SoapElement attribute on the return value names
        ''' the response part result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getLinkTypes(  ) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapLinkType()
            ' New Object(-1) {} is a zero-length array, since its upper bound is -1, so the
            ' request carries no parameters. Invoke blocks until the response arrives, throws on a
            ' SOAP fault or transport failure, and returns the response parts with the return
            ' value first.
            Dim results() As Object = Me.Invoke("getLinkTypes", New Object(-1) {})
            ' Element 0 holds the deserialized return value. If that part is nil, casting Nothing
            ' to an array type gives Nothing rather than an empty array, so callers should test
            ' for Nothing before looping.
            Return CType(results(0),DesignMapLinkType())
        End Function

        ''' <summary>
        ''' Begin half of the IAsyncResult pattern. It returns at once, and the callback runs when
        ''' the call finishes without being moved to the caller's synchronization context.
        ''' EndgetLinkTypes must then be called with the returned IAsyncResult to collect the value.
        ''' </summary>
        Public Function BegingetLinkTypes(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The name string is how the base class finds the SoapRpcMethod metadata on the
            ' blocking getLinkTypes method. Renaming that method without changing this string, or
            ' the reverse, makes every variant fail at run time.
            Return Me.BeginInvoke("getLinkTypes", New Object(-1) {}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Takes the IAsyncResult returned by BegingetLinkTypes. EndInvoke blocks if the call is
        ''' still running and rethrows any failure, so exceptions surface here rather than inside
        ''' the callback.
        ''' </summary>
        Public Function EndgetLinkTypes(ByVal asyncResult As System.IAsyncResult) As DesignMapLinkType()
            ' Same result layout as the blocking call: the return value is the first element.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapLinkType())
        End Function

        ''' <summary>
        ''' Parameterless start of getLinkTypes. The completion arrives through
        ''' getLinkTypesCompleted with UserState set to Nothing.
        ''' </summary>
        Public Overloads Sub getLinkTypesAsync()
            Me.getLinkTypesAsync(Nothing)
        End Sub

        ''' <summary>
        ''' One getLinkTypesOperationCompleted delegate per instance, created on the first call and
        ''' shared by every later one.
        ''' </summary>
        Public Overloads Sub getLinkTypesAsync(ByVal userState As Object)
            If (Me.getLinkTypesOperationCompleted Is Nothing) Then
                Me.getLinkTypesOperationCompleted = AddressOf Me.OngetLinkTypesOperationCompleted
            End If
            ' Zero arguments, matching the blocking getLinkTypes, so all three styles send the
            ' same request.
            Me.InvokeAsync("getLinkTypes", New Object(-1) {}, Me.getLinkTypesOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises getLinkTypesCompleted only when a handler is attached, on the context captured at
        ''' start.
        ''' </summary>
        Private Sub OngetLinkTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getLinkTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getLinkTypesCompleted(Me, New getLinkTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same binding and namespace as the other operations. Only the operation name and the
        ''' single string parameter differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getLinkedDesignMapNodes(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode()
            ' String_1 travels as the only parameter. No check runs on this side, so an empty or
            ' Nothing value reaches the serializer as given.
            Dim results() As Object = Me.Invoke("getLinkedDesignMapNodes", New Object() {String_1})
            Return CType(results(0),DesignMapNode())
        End Function

        ''' <summary>
        ''' Argument list mirrors the blocking call, with callback and asyncState appended.
        ''' asyncState comes back through IAsyncResult.AsyncState.
        ''' </summary>
        Public Function BegingetLinkedDesignMapNodes(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getLinkedDesignMapNodes", New Object() {String_1}, callback, asyncState)
        End Function

        ''' <summary>
        ''' This cast to DesignMapNode() matches the blocking variant. If the server's result type
        ''' changes, all three casts for this operation must change together.
        ''' </summary>
        Public Function EndgetLinkedDesignMapNodes(ByVal asyncResult As System.IAsyncResult) As DesignMapNode()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode())
        End Function

        ''' <summary>
        ''' Starts getLinkedDesignMapNodes with Nothing as the user state.
        ''' </summary>
        Public Overloads Sub getLinkedDesignMapNodesAsync(ByVal String_1 As String)
            Me.getLinkedDesignMapNodesAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Lazily creates the shared completion delegate, then starts the call without waiting for
        ''' it.
        ''' </summary>
        Public Overloads Sub getLinkedDesignMapNodesAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getLinkedDesignMapNodesOperationCompleted Is Nothing) Then
                Me.getLinkedDesignMapNodesOperationCompleted = AddressOf Me.OngetLinkedDesignMapNodesOperationCompleted
            End If
            Me.InvokeAsync("getLinkedDesignMapNodes", New Object() {String_1}, Me.getLinkedDesignMapNodesOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Routes the finished getLinkedDesignMapNodes call to its Completed event, or drops it
        ''' when no handler is attached.
        ''' </summary>
        Private Sub OngetLinkedDesignMapNodesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getLinkedDesignMapNodesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getLinkedDesignMapNodesCompleted(Me, New getLinkedDesignMapNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends a whole DesignMapNode array and receives one back, so both directions depend on
        ''' DesignMapNode serialization.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getNewerNodes(ByVal arrayOfDesignMapNode_1() As DesignMapNode) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode()
            ' The node array is wrapped as the single element of a new Object array. Without that
            ' wrapper, VB array covariance would let the DesignMapNode() itself serve as the
            ' parameter list. A three-node array would then be read as three separate arguments
            ' and would not match this one-parameter operation.
            Dim results() As Object = Me.Invoke("getNewerNodes", New Object() {arrayOfDesignMapNode_1})
            Return CType(results(0),DesignMapNode())
        End Function

        ''' <summary>
        ''' The same wrapping applies here: New Object() {arrayOfDesignMapNode_1} has length 1
        ''' whatever the node count.
        ''' </summary>
        Public Function BegingetNewerNodes(ByVal arrayOfDesignMapNode_1() As DesignMapNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getNewerNodes", New Object() {arrayOfDesignMapNode_1}, callback, asyncState)
        End Function

        Public Function EndgetNewerNodes(ByVal asyncResult As System.IAsyncResult) As DesignMapNode()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode())
        End Function

        ''' <summary>
        ''' Starts getNewerNodes with Nothing as the user state, passing the node array through
        ''' unchanged.
        ''' </summary>
        Public Overloads Sub getNewerNodesAsync(ByVal arrayOfDesignMapNode_1() As DesignMapNode)
            Me.getNewerNodesAsync(arrayOfDesignMapNode_1, Nothing)
        End Sub

        ''' <summary>
        ''' The array is captured by reference in the argument list. If the caller changes it before
        ''' the request is serialized, those changes may be what gets sent.
        ''' </summary>
        Public Overloads Sub getNewerNodesAsync(ByVal arrayOfDesignMapNode_1() As DesignMapNode, ByVal userState As Object)
            If (Me.getNewerNodesOperationCompleted Is Nothing) Then
                Me.getNewerNodesOperationCompleted = AddressOf Me.OngetNewerNodesOperationCompleted
            End If
            ' Same one-element wrapping as in the blocking and Begin variants.
            Me.InvokeAsync("getNewerNodes", New Object() {arrayOfDesignMapNode_1}, Me.getNewerNodesOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises getNewerNodesCompleted with the raw results. A handler must check Error before
        ''' trusting them.
        ''' </summary>
        Private Sub OngetNewerNodesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getNewerNodesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getNewerNodesCompleted(Me, New getNewerNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes one string and, as the return type shows, yields an array of DesignMapNode rather
        ''' than a single node.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getNodeInfo(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode()
            Dim results() As Object = Me.Invoke("getNodeInfo", New Object() {String_1})
            Return CType(results(0),DesignMapNode())
        End Function

        Public Function BegingetNodeInfo(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin variant of getNodeInfo; pair it with EndgetNodeInfo on the same IAsyncResult.
            Return Me.BeginInvoke("getNodeInfo", New Object() {String_1}, callback, asyncState)
        End Function

        Public Function EndgetNodeInfo(ByVal asyncResult As System.IAsyncResult) As DesignMapNode()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode())
        End Function

        Public Overloads Sub getNodeInfoAsync(ByVal String_1 As String)
            Me.getNodeInfoAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Starts getNodeInfo without blocking. The outcome arrives through getNodeInfoCompleted.
        ''' </summary>
        Public Overloads Sub getNodeInfoAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getNodeInfoOperationCompleted Is Nothing) Then
                Me.getNodeInfoOperationCompleted = AddressOf Me.OngetNodeInfoOperationCompleted
            End If
            Me.InvokeAsync("getNodeInfo", New Object() {String_1}, Me.getNodeInfoOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs on the context captured when getNodeInfoAsync was called, so in a forms application
        ''' a handler can update controls directly.
        ''' </summary>
        Private Sub OngetNodeInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getNodeInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getNodeInfoCompleted(Me, New getNodeInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Parameterless operation returning a NodeStatus array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getNodeStatuses(  ) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeStatus()
            Dim results() As Object = Me.Invoke("getNodeStatuses", New Object(-1) {})
            Return CType(results(0),NodeStatus())
        End Function

        ''' <summary>
        ''' Only the callback and state are passed, because the operation itself takes no arguments.
        ''' </summary>
        Public Function BegingetNodeStatuses(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getNodeStatuses", New Object(-1) {}, callback, asyncState)
        End Function

        Public Function EndgetNodeStatuses(ByVal asyncResult As System.IAsyncResult) As NodeStatus()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),NodeStatus())
        End Function

        ''' <summary>
        ''' Parameterless start; completion raises getNodeStatusesCompleted with UserState Nothing.
        ''' </summary>
        Public Overloads Sub getNodeStatusesAsync()
            Me.getNodeStatusesAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Creates the getNodeStatuses completion delegate once per instance before starting the
        ''' call.
        ''' </summary>
        Public Overloads Sub getNodeStatusesAsync(ByVal userState As Object)
            If (Me.getNodeStatusesOperationCompleted Is Nothing) Then
                Me.getNodeStatusesOperationCompleted = AddressOf Me.OngetNodeStatusesOperationCompleted
            End If
            Me.InvokeAsync("getNodeStatuses", New Object(-1) {}, Me.getNodeStatusesOperationCompleted, userState)
        End Sub

        Private Sub OngetNodeStatusesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getNodeStatusesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getNodeStatusesCompleted(Me, New getNodeStatusesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Follows the same parameterless pattern as getLinkTypes and getNodeStatuses, returning a
        ''' NodeType array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getNodeTypes(  ) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeType()
            Dim results() As Object = Me.Invoke("getNodeTypes", New Object(-1) {})
            Return CType(results(0),NodeType())
        End Function

        ''' <summary>
        ''' Begin variant with no operation arguments, only the callback and state.
        ''' </summary>
        Public Function BegingetNodeTypes(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getNodeTypes", New Object(-1) {}, callback, asyncState)
        End Function

        Public Function EndgetNodeTypes(ByVal asyncResult As System.IAsyncResult) As NodeType()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),NodeType())
        End Function

        Public Overloads Sub getNodeTypesAsync()
            Me.getNodeTypesAsync(Nothing)
        End Sub

        ''' <summary>
        ''' The delegate field is reused across calls, so overlapping getNodeTypesAsync calls share
        ''' one handler and are told apart only by userState.
        ''' </summary>
        Public Overloads Sub getNodeTypesAsync(ByVal userState As Object)
            If (Me.getNodeTypesOperationCompleted Is Nothing) Then
                Me.getNodeTypesOperationCompleted = AddressOf Me.OngetNodeTypesOperationCompleted
            End If
            Me.InvokeAsync("getNodeTypes", New Object(-1) {}, Me.getNodeTypesOperationCompleted, userState)
        End Sub

        Private Sub OngetNodeTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getNodeTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getNodeTypesCompleted(Me, New getNodeTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The widest operation in this group: two strings, an integer and a string array,
        ''' returning a single DesignMap.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getPath(ByVal String_1 As String, ByVal String_2 As String, ByVal int_3 As Integer, ByVal arrayOfString_4() As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap
            ' Worked example: getPath("a", "b", 3, {"x", "y"}) builds the four-element array {"a",
            ' "b", 3, {"x", "y"}}. The integer is boxed and the string array stays one element, so
            ' the request has exactly four parameters.
            Dim results() As Object = Me.Invoke("getPath", New Object() {String_1, String_2, int_3, arrayOfString_4})
            ' Returns a single DesignMap rather than an array. A nil result part comes back as
            ' Nothing.
            Return CType(results(0),DesignMap)
        End Function

        Public Function BegingetPath(ByVal String_1 As String, ByVal String_2 As String, ByVal int_3 As Integer, ByVal arrayOfString_4() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Packing must match the blocking call element for element, since both use the same
            ' operation metadata.
            Return Me.BeginInvoke("getPath", New Object() {String_1, String_2, int_3, arrayOfString_4}, callback, asyncState)
        End Function

        Public Function EndgetPath(ByVal asyncResult As System.IAsyncResult) As DesignMap
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap)
        End Function

        Public Overloads Sub getPathAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal int_3 As Integer, ByVal arrayOfString_4() As String)
            ' Forwards all four arguments unchanged and adds Nothing as the user state.
            Me.getPathAsync(String_1, String_2, int_3, arrayOfString_4, Nothing)
        End Sub

        Public Overloads Sub getPathAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal int_3 As Integer, ByVal arrayOfString_4() As String, ByVal userState As Object)
            If (Me.getPathOperationCompleted Is Nothing) Then
                Me.getPathOperationCompleted = AddressOf Me.OngetPathOperationCompleted
            End If
            ' The same four-element packing is written out separately in the blocking, Begin and
            ' event variants. An edit to one copy must be repeated in the others, or the variants
            ' will send different requests.
            Me.InvokeAsync("getPath", New Object() {String_1, String_2, int_3, arrayOfString_4}, Me.getPathOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises getPathCompleted when a handler is attached, passing along results, error, cancel
        ''' flag and state.
        ''' </summary>
        Private Sub OngetPathOperationCompleted(ByVal arg As Object)
            If (Not (Me.getPathCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getPathCompleted(Me, New getPathCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes a string and a Boolean flag and returns a plain string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getProjectData(ByVal String_1 As String, ByVal boolean_2 As Boolean) As <System.Xml.Serialization.SoapElementAttribute("result")> String
            ' Two parameters in order: the string, then the boxed Boolean.
            Dim results() As Object = Me.Invoke("getProjectData", New Object() {String_1, boolean_2})
            ' Casting an Object that holds a String returns it unchanged. A nil result gives
            ' Nothing, not an empty string.
            Return CType(results(0),String)
        End Function

        Public Function BegingetProjectData(ByVal String_1 As String, ByVal boolean_2 As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getProjectData", New Object() {String_1, boolean_2}, callback, asyncState)
        End Function

        Public Function EndgetProjectData(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' Starts getProjectData with Nothing as the user state.
        ''' </summary>
        Public Overloads Sub getProjectDataAsync(ByVal String_1 As String, ByVal boolean_2 As Boolean)
            Me.getProjectDataAsync(String_1, boolean_2, Nothing)
        End Sub

        ''' <summary>
        ''' Lazily creates the getProjectData completion delegate, then starts the call with the
        ''' same two-element argument array.
        ''' </summary>
        Public Overloads Sub getProjectDataAsync(ByVal String_1 As String, ByVal boolean_2 As Boolean, ByVal userState As Object)
            If (Me.getProjectDataOperationCompleted Is Nothing) Then
                Me.getProjectDataOperationCompleted = AddressOf Me.OngetProjectDataOperationCompleted
            End If
            Me.InvokeAsync("getProjectData", New Object() {String_1, boolean_2}, Me.getProjectDataOperationCompleted, userState)
        End Sub

        Private Sub OngetProjectDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.getProjectDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getProjectDataCompleted(Me, New getProjectDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes one string and returns an array of DesignMap, unlike getPath, which returns one
        ''' map.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getRelatedMaps(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMap()
            Dim results() As Object = Me.Invoke("getRelatedMaps", New Object() {String_1})
            ' Array cast; Nothing when the result part is nil.
            Return CType(results(0),DesignMap())
        End Function

        Public Function BegingetRelatedMaps(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getRelatedMaps", New Object() {String_1}, callback, asyncState)
        End Function

        Public Function EndgetRelatedMaps(ByVal asyncResult As System.IAsyncResult) As DesignMap()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMap())
        End Function

        Public Overloads Sub getRelatedMapsAsync(ByVal String_1 As String)
            Me.getRelatedMapsAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Starts getRelatedMaps without blocking; the result arrives through
        ''' getRelatedMapsCompleted.
        ''' </summary>
        Public Overloads Sub getRelatedMapsAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getRelatedMapsOperationCompleted Is Nothing) Then
                Me.getRelatedMapsOperationCompleted = AddressOf Me.OngetRelatedMapsOperationCompleted
            End If
            Me.InvokeAsync("getRelatedMaps", New Object() {String_1}, Me.getRelatedMapsOperationCompleted, userState)
        End Sub

        Private Sub OngetRelatedMapsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRelatedMapsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getRelatedMapsCompleted(Me, New getRelatedMapsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Returns one Rule for one string, whereas getRules and getRulesInFolder return Rule
        ''' arrays.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getRule(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Rule
            Dim results() As Object = Me.Invoke("getRule", New Object() {String_1})
            ' Single-object cast; Nothing when the server returns no rule.
            Return CType(results(0),Rule)
        End Function

        Public Function BegingetRule(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getRule", New Object() {String_1}, callback, asyncState)
        End Function

        Public Function EndgetRule(ByVal asyncResult As System.IAsyncResult) As Rule
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Rule)
        End Function

        ''' <summary>
        ''' Starts getRule with Nothing as the user state.
        ''' </summary>
        Public Overloads Sub getRuleAsync(ByVal String_1 As String)
            Me.getRuleAsync(String_1, Nothing)
        End Sub

        ''' <summary>
        ''' Creates the shared getRule delegate on first use before starting the call.
        ''' </summary>
        Public Overloads Sub getRuleAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getRuleOperationCompleted Is Nothing) Then
                Me.getRuleOperationCompleted = AddressOf Me.OngetRuleOperationCompleted
            End If
            Me.InvokeAsync("getRule", New Object() {String_1}, Me.getRuleOperationCompleted, userState)
        End Sub

        Private Sub OngetRuleOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getRuleCompleted(Me, New getRuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes no parameters and types its result as Rule(), so folders and rules share one type
        ''' on this client.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getRuleFolders(  ) As <System.Xml.Serialization.SoapElementAttribute("result")> Rule()
            Dim results() As Object = Me.Invoke("getRuleFolders", New Object(-1) {})
            Return CType(results(0),Rule())
        End Function

        ''' <summary>
        ''' Begin variant with only the callback and state, since the operation has no arguments.
        ''' </summary>
        Public Function BegingetRuleFolders(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getRuleFolders", New Object(-1) {}, callback, asyncState)
        End Function

        Public Function EndgetRuleFolders(ByVal asyncResult As System.IAsyncResult) As Rule()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Rule())
        End Function

        Public Overloads Sub getRuleFoldersAsync()
            Me.getRuleFoldersAsync(Nothing)
        End Sub

        ''' <summary>
        ''' The completion delegate for getRuleFolders is created once per instance, then reused.
        ''' </summary>
        Public Overloads Sub getRuleFoldersAsync(ByVal userState As Object)
            If (Me.getRuleFoldersOperationCompleted Is Nothing) Then
                Me.getRuleFoldersOperationCompleted = AddressOf Me.OngetRuleFoldersOperationCompleted
            End If
            Me.InvokeAsync("getRuleFolders", New Object(-1) {}, Me.getRuleFoldersOperationCompleted, userState)
        End Sub

        Private Sub OngetRuleFoldersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRuleFoldersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getRuleFoldersCompleted(Me, New getRuleFoldersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Maps one string to a single RuleType.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getRuleType(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> RuleType
            ' Sends String_1 as the only parameter and casts element 0 to RuleType.
            Dim results() As Object = Me.Invoke("getRuleType", New Object() {String_1})
            Return CType(results(0),RuleType)
        End Function

        Public Function BegingetRuleType(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getRuleType", New Object() {String_1}, callback, asyncState)
        End Function

        Public Function EndgetRuleType(ByVal asyncResult As System.IAsyncResult) As RuleType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RuleType)
        End Function

        ''' <summary>
        ''' Starts getRuleType with Nothing as the user state.
        ''' </summary>
        Public Overloads Sub getRuleTypeAsync(ByVal String_1 As String)
            Me.getRuleTypeAsync(String_1, Nothing)
        End Sub

        Public Overloads Sub getRuleTypeAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getRuleTypeOperationCompleted Is Nothing) Then
                Me.getRuleTypeOperationCompleted = AddressOf Me.OngetRuleTypeOperationCompleted
            End If
            Me.InvokeAsync("getRuleType", New Object() {String_1}, Me.getRuleTypeOperationCompleted, userState)
        End Sub

        Private Sub OngetRuleTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRuleTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getRuleTypeCompleted(Me, New getRuleTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends two strings, in this order, and returns a Rule array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getRules(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Rule()
            ' Order matters: String_1 goes first and String_2 second, matching the remote
            ' parameter list.
            Dim results() As Object = Me.Invoke("getRules", New Object() {String_1, String_2})
            Return CType(results(0),Rule())
        End Function

        Public Function BegingetRules(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getRules", New Object() {String_1, String_2}, callback, asyncState)
        End Function

        Public Function EndgetRules(ByVal asyncResult As System.IAsyncResult) As Rule()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Rule())
        End Function

        ''' <summary>
        ''' Forwards both strings unchanged and adds Nothing as the user state.
        ''' </summary>
        Public Overloads Sub getRulesAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.getRulesAsync(String_1, String_2, Nothing)
        End Sub

        Public Overloads Sub getRulesAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.getRulesOperationCompleted Is Nothing) Then
                Me.getRulesOperationCompleted = AddressOf Me.OngetRulesOperationCompleted
            End If
            Me.InvokeAsync("getRules", New Object() {String_1, String_2}, Me.getRulesOperationCompleted, userState)
        End Sub

        Private Sub OngetRulesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRulesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getRulesCompleted(Me, New getRulesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes one string and returns a Rule array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getRulesInFolder(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Rule()
            Dim results() As Object = Me.Invoke("getRulesInFolder", New Object() {String_1})
            Return CType(results(0),Rule())
        End Function

        ''' <summary>
        ''' Begin variant of getRulesInFolder; EndgetRulesInFolder must receive the IAsyncResult it
        ''' returns.
        ''' </summary>
        Public Function BegingetRulesInFolder(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getRulesInFolder", New Object() {String_1}, callback, asyncState)
        End Function

        Public Function EndgetRulesInFolder(ByVal asyncResult As System.IAsyncResult) As Rule()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Rule())
        End Function

        Public Overloads Sub getRulesInFolderAsync(ByVal String_1 As String)
            Me.getRulesInFolderAsync(String_1, Nothing)
        End Sub

        Public Overloads Sub getRulesInFolderAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.getRulesInFolderOperationCompleted Is Nothing) Then
                Me.getRulesInFolderOperationCompleted = AddressOf Me.OngetRulesInFolderOperationCompleted
            End If
            ' One-element argument array, the same as in the blocking and Begin variants of
            ' getRulesInFolder.
            Me.InvokeAsync("getRulesInFolder", New Object() {String_1}, Me.getRulesInFolderOperationCompleted, userState)
        End Sub

        Private Sub OngetRulesInFolderOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRulesInFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getRulesInFolderCompleted(Me, New getRulesInFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Returns a bare Integer, and this client gives the number no meaning of its own.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")> _
        Public Function getServerStatus(  ) As <System.Xml.Serialization.SoapElementAttribute("result")> Integer
            Dim results() As Object = Me.Invoke("getServerStatus", New Object(-1) {})
            ' CType unboxes the returned value. If element 0 were Nothing, VB conversion would
            ' give 0, which a caller cannot tell apart from a real zero status.
            Return CType(results(0),Integer)
        End Function

        Public Function BegingetServerStatus(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin variant with no operation arguments, only the callback and state.
            Return Me.BeginInvoke("getServerStatus", New Object(-1) {}, callback, asyncState)
        End Function

        Public Function EndgetServerStatus(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same unboxing as the blocking call. Failures of the remote call are thrown by
            ' EndInvoke before the conversion runs.
            Return CType(results(0),Integer)
        End Function

        ''' <summary>
        ''' Starts getServerStatus with Nothing as the user state by forwarding to the overload that
        ''' takes one.
        ''' </summary>
        Public Overloads Sub getServerStatusAsync()
            Me.getServerStatusAsync(Nothing)
        End Sub

    End Class

End Namespace
