' Acts as a SOAP client for a remote service: each call on this partial class becomes an RPC-style
' SOAP message sent through the base SoapHttpClientProtocol. Operations appear in up to three
' forms that share one wire contract: a blocking method marked with SoapRpcMethodAttribute, a
' Begin/End pair using the IAsyncResult pattern, and an Async overload pair that finishes through
' a cached callback and a Completed event. Every form names the remote operation by a string,
' which the base class matches against the attributed method of the same name. That string, the
' parameter list and the order of values in each Object array must therefore stay in step. Replies
' come back as an Object array whose first slot holds the return value, cast to the declared type.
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
        ''' Passes Nothing as userState, so the completed event reports a Nothing UserState, and
        ''' handlers cannot use UserState to tell several such calls apart when they overlap.
        ''' </summary>
        Public Overloads Sub addLinkActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            Me.addLinkActionAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        Public Overloads Sub addLinkActionAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            ' The SendOrPostCallback is built on the first async call only and kept in a field, so
            ' later calls reuse the same delegate. The base class invokes it when the request
            ' finishes and passes an InvokeCompletedEventArgs as its argument.
            If (Me.addLinkActionOperationCompleted Is Nothing) Then
                Me.addLinkActionOperationCompleted = AddressOf Me.OnaddLinkActionOperationCompleted
            End If
            ' The three strings are sent in this order and matched by position to the parameters
            ' of the attributed method named "addLinkAction", so swapping two entries changes
            ' which value the server receives for each. userState travels with the request and
            ' comes back unchanged in the completed event.
            Me.InvokeAsync("addLinkAction", New Object() {String_1, String_2, String_3}, Me.addLinkActionOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddLinkActionOperationCompleted(ByVal arg As Object)
            ' Tests the hidden backing field that VB creates for the addLinkActionCompleted event.
            ' When no handler is attached, no event args are built and the reply is simply
            ' dropped.
            If (Not (Me.addLinkActionCompletedEvent) Is Nothing) Then
                ' Calls started by addLinkActionAsync reach this callback with an
                ' InvokeCompletedEventArgs from the base class, so the cast holds for them.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed args rather
                ' than thrown. A failed call still raises the event, so handlers need to look at
                ' Error before relying on the result.
                RaiseEvent addLinkActionCompleted(Me, New addLinkActionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The empty action string sends an empty SOAPAction header. In RPC style, parameters
        ''' become child elements of an element named after the operation in RequestNamespace, and
        ''' the reply is read from ResponseNamespace. Parameter names become element names here, so
        ''' renaming DesignMapLinkType_1 changes the XML that the server sees.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addLinkType(ByVal DesignMapLinkType_1 As DesignMapLinkType) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapLinkType
            ' Blocks until the HTTP response arrives. A SOAP fault surfaces here as a
            ' SoapException and a transport failure as a WebException. results(0) is the value
            ' read from the element named "result", as declared by SoapElementAttribute on the
            ' return type.
            Dim results() As Object = Me.Invoke("addLinkType", New Object() {DesignMapLinkType_1})
            ' CType lets Nothing pass through, so an empty reply yields Nothing, while a value of
            ' any other type throws InvalidCastException.
            Return CType(results(0),DesignMapLinkType)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The callback runs once the reply is in, and
        ''' asyncState comes back as IAsyncResult.AsyncState. This method reuses the attribute
        ''' metadata of addLinkType through the shared operation name, so it needs no SOAP attribute
        ''' of its own.
        ''' </summary>
        Public Function BeginaddLinkType(ByVal DesignMapLinkType_1 As DesignMapLinkType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addLinkType", New Object() {DesignMapLinkType_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must receive the IAsyncResult that BeginaddLinkType returned. It waits if the call has
        ''' not finished yet, and any failure of the request is thrown here rather than from
        ''' BeginaddLinkType.
        ''' </summary>
        Public Function EndaddLinkType(ByVal asyncResult As System.IAsyncResult) As DesignMapLinkType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapLinkType)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes a Nothing userState on to the two-argument form below.
        ''' </summary>
        Public Overloads Sub addLinkTypeAsync(ByVal DesignMapLinkType_1 As DesignMapLinkType)
            Me.addLinkTypeAsync(DesignMapLinkType_1, Nothing)
        End Sub
        
        Public Overloads Sub addLinkTypeAsync(ByVal DesignMapLinkType_1 As DesignMapLinkType, ByVal userState As Object)
            ' The Nothing check makes the field assignment happen once. If two threads make their
            ' first call together, each assigns a delegate to the same method on Me, so either
            ' result works.
            If (Me.addLinkTypeOperationCompleted Is Nothing) Then
                Me.addLinkTypeOperationCompleted = AddressOf Me.OnaddLinkTypeOperationCompleted
            End If
            ' The single DesignMapLinkType is wrapped in a one-element array, because the base
            ' class always takes parameters as an Object array, even for one argument.
            Me.InvokeAsync("addLinkType", New Object() {DesignMapLinkType_1}, Me.addLinkTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddLinkTypeOperationCompleted(ByVal arg As Object)
            ' Only raises addLinkTypeCompleted if some handler has subscribed; otherwise the
            ' completion is ignored.
            If (Not (Me.addLinkTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive invokeArgs.Results, the whole reply array, wrapped in
                ' addLinkTypeCompletedEventArgs together with the error, the cancel flag and the
                ' caller's userState.
                RaiseEvent addLinkTypeCompleted(Me, New addLinkTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same RPC contract as the other attributed methods. The operation is addLogLink and the
        ''' reply element is named "result".
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addLogLink(ByVal LinkLog_1 As LinkLog) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkLog
            ' The base class serializes the LinkLog into the request with SOAP encoding. The
            ' LinkLog returned is a new object read from the reply, not the instance passed in, so
            ' changes the server makes show up only in the return value.
            Dim results() As Object = Me.Invoke("addLogLink", New Object() {LinkLog_1})
            Return CType(results(0),LinkLog)
        End Function
        
        ''' <summary>
        ''' Pairs with EndaddLogLink. Each Begin call must be matched by one End call with the
        ''' IAsyncResult it returned, in order to collect the result or the error.
        ''' </summary>
        Public Function BeginaddLogLink(ByVal LinkLog_1 As LinkLog, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addLogLink", New Object() {LinkLog_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Index 0 holds the return value. The blocking addLogLink method uses the same index
        ''' because both forms read one reply shape.
        ''' </summary>
        Public Function EndaddLogLink(ByVal asyncResult As System.IAsyncResult) As LinkLog
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),LinkLog)
        End Function
        
        Public Overloads Sub addLogLinkAsync(ByVal LinkLog_1 As LinkLog)
            Me.addLogLinkAsync(LinkLog_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback field is specific to addLogLink, so completions of this operation never go
        ''' through the handlers of other operations, even while several kinds of call are pending
        ''' on the same instance.
        ''' </summary>
        Public Overloads Sub addLogLinkAsync(ByVal LinkLog_1 As LinkLog, ByVal userState As Object)
            If (Me.addLogLinkOperationCompleted Is Nothing) Then
                Me.addLogLinkOperationCompleted = AddressOf Me.OnaddLogLinkOperationCompleted
            End If
            Me.InvokeAsync("addLogLink", New Object() {LinkLog_1}, Me.addLogLinkOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddLogLinkOperationCompleted(ByVal arg As Object)
            ' The same guard as the other completion callbacks: the event is raised only when it
            ' has subscribers.
            If (Not (Me.addLogLinkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addLogLinkCompleted(Me, New addLogLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes two strings and returns a DesignMapNode built from the "result" element of the
        ''' reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addNode(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode
            ' String_1 goes first and String_2 second, and each keeps its own parameter name on
            ' the wire, so the two strings must not be swapped in the array.
            Dim results() As Object = Me.Invoke("addNode", New Object() {String_1, String_2})
            ' A reply whose result is absent or nil reaches this point as Nothing and is returned
            ' unchanged.
            Return CType(results(0),DesignMapNode)
        End Function
        
        ''' <summary>
        ''' Carries the same two strings as addNode, followed by the standard callback and
        ''' asyncState pair of the IAsyncResult pattern.
        ''' </summary>
        Public Function BeginaddNode(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addNode", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        Public Function EndaddNode(ByVal asyncResult As System.IAsyncResult) As DesignMapNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode)
        End Function
        
        Public Overloads Sub addNodeAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.addNodeAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form of addNode. It returns immediately, and the node later arrives through
        ''' addNodeCompleted.
        ''' </summary>
        Public Overloads Sub addNodeAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.addNodeOperationCompleted Is Nothing) Then
                Me.addNodeOperationCompleted = AddressOf Me.OnaddNodeOperationCompleted
            End If
            Me.InvokeAsync("addNode", New Object() {String_1, String_2}, Me.addNodeOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddNodeOperationCompleted(ByVal arg As Object)
            ' Checking the backing field before building the args avoids allocating event
            ' arguments when nothing listens.
            If (Not (Me.addNodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addNodeCompleted(Me, New addNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one DesignMapNode and receives a DesignMapNode in reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addNodeRevision(ByVal DesignMapNode_1 As DesignMapNode) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode
            ' The reply is read from the response and not merged into DesignMapNode_1, so callers
            ' that keep the argument must replace it with the returned node to see server-side
            ' values.
            Dim results() As Object = Me.Invoke("addNodeRevision", New Object() {DesignMapNode_1})
            Return CType(results(0),DesignMapNode)
        End Function
        
        ''' <summary>
        ''' Same operation name as addNodeRevision, so it shares that method's namespaces and
        ''' "result" element.
        ''' </summary>
        Public Function BeginaddNodeRevision(ByVal DesignMapNode_1 As DesignMapNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addNodeRevision", New Object() {DesignMapNode_1}, callback, asyncState)
        End Function
        
        Public Function EndaddNodeRevision(ByVal asyncResult As System.IAsyncResult) As DesignMapNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode)
        End Function
        
        Public Overloads Sub addNodeRevisionAsync(ByVal DesignMapNode_1 As DesignMapNode)
            Me.addNodeRevisionAsync(DesignMapNode_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is handed back in addNodeRevisionCompletedEventArgs. Passing a distinct object
        ''' per call lets a handler match each reply to its request.
        ''' </summary>
        Public Overloads Sub addNodeRevisionAsync(ByVal DesignMapNode_1 As DesignMapNode, ByVal userState As Object)
            If (Me.addNodeRevisionOperationCompleted Is Nothing) Then
                Me.addNodeRevisionOperationCompleted = AddressOf Me.OnaddNodeRevisionOperationCompleted
            End If
            Me.InvokeAsync("addNodeRevision", New Object() {DesignMapNode_1}, Me.addNodeRevisionOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddNodeRevisionOperationCompleted(ByVal arg As Object)
            If (Not (Me.addNodeRevisionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addNodeRevisionCompleted(Me, New addNodeRevisionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes an array of nodes and returns an array. The return element is again named
        ''' "result".
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addNodeRevisions(ByVal arrayOfDesignMapNode_1() As DesignMapNode) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode()
            ' The whole array becomes the single item of the outer Object array, so the base class
            ' sends it as one SOAP-encoded array parameter instead of spreading the nodes across
            ' separate parameters.
            Dim results() As Object = Me.Invoke("addNodeRevisions", New Object() {arrayOfDesignMapNode_1})
            ' The cast targets the array type DesignMapNode(). A Nothing result passes through as
            ' Nothing, so callers should check for it before iterating.
            Return CType(results(0),DesignMapNode())
        End Function
        
        Public Function BeginaddNodeRevisions(ByVal arrayOfDesignMapNode_1() As DesignMapNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addNodeRevisions", New Object() {arrayOfDesignMapNode_1}, callback, asyncState)
        End Function
        
        Public Function EndaddNodeRevisions(ByVal asyncResult As System.IAsyncResult) As DesignMapNode()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Casts to DesignMapNode() in the same way as the blocking form, so both paths hand
            ' callers the same type.
            Return CType(results(0),DesignMapNode())
        End Function
        
        Public Overloads Sub addNodeRevisionsAsync(ByVal arrayOfDesignMapNode_1() As DesignMapNode)
            Me.addNodeRevisionsAsync(arrayOfDesignMapNode_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' As with the blocking form, the array is wrapped once, so its elements are not taken as
        ''' separate parameters.
        ''' </summary>
        Public Overloads Sub addNodeRevisionsAsync(ByVal arrayOfDesignMapNode_1() As DesignMapNode, ByVal userState As Object)
            If (Me.addNodeRevisionsOperationCompleted Is Nothing) Then
                Me.addNodeRevisionsOperationCompleted = AddressOf Me.OnaddNodeRevisionsOperationCompleted
            End If
            Me.InvokeAsync("addNodeRevisions", New Object() {arrayOfDesignMapNode_1}, Me.addNodeRevisionsOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddNodeRevisionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.addNodeRevisionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addNodeRevisionsCompleted(Me, New addNodeRevisionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a NodeStatus and returns the NodeStatus from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addNodeStatus(ByVal NodeStatus_1 As NodeStatus) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeStatus
            Dim results() As Object = Me.Invoke("addNodeStatus", New Object() {NodeStatus_1})
            Return CType(results(0),NodeStatus)
        End Function
        
        ''' <summary>
        ''' Takes and returns the same type as addNodeStatus. Only the operation name string
        ''' differs, and that string alone decides which server operation runs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateNodeStatus(ByVal NodeStatus_1 As NodeStatus) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeStatus
            ' Blocking form only. It is driven by the name "updateNodeStatus", and that name must
            ' match this method's own name for the base class to find its attribute.
            Dim results() As Object = Me.Invoke("updateNodeStatus", New Object() {NodeStatus_1})
            Return CType(results(0),NodeStatus)
        End Function
        
        ''' <summary>
        ''' Uses the operation name "addNodeStatus", so it starts an add, not an update.
        ''' </summary>
        Public Function BeginaddNodeStatus(ByVal NodeStatus_1 As NodeStatus, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addNodeStatus", New Object() {NodeStatus_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns the NodeStatus from results(0) once the asynchronous addNodeStatus call has
        ''' completed.
        ''' </summary>
        Public Function EndaddNodeStatus(ByVal asyncResult As System.IAsyncResult) As NodeStatus
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),NodeStatus)
        End Function
        
        Public Overloads Sub addNodeStatusAsync(ByVal NodeStatus_1 As NodeStatus)
            Me.addNodeStatusAsync(NodeStatus_1, Nothing)
        End Sub
        
        Public Overloads Sub addNodeStatusAsync(ByVal NodeStatus_1 As NodeStatus, ByVal userState As Object)
            If (Me.addNodeStatusOperationCompleted Is Nothing) Then
                Me.addNodeStatusOperationCompleted = AddressOf Me.OnaddNodeStatusOperationCompleted
            End If
            ' Starts the asynchronous add and returns at once. The outcome is reported through
            ' addNodeStatusCompleted.
            Me.InvokeAsync("addNodeStatus", New Object() {NodeStatus_1}, Me.addNodeStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddNodeStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.addNodeStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addNodeStatusCompleted(Me, New addNodeStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Two strings in and a DesignMapNode out, like addNode, but a different operation is
        ''' called on the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addNodeToView(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapNode
            ' Parameter order is String_1 then String_2. It must match the attributed signature,
            ' since the values are paired with names by position.
            Dim results() As Object = Me.Invoke("addNodeToView", New Object() {String_1, String_2})
            Return CType(results(0),DesignMapNode)
        End Function
        
        Public Function BeginaddNodeToView(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addNodeToView", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        Public Function EndaddNodeToView(ByVal asyncResult As System.IAsyncResult) As DesignMapNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapNode)
        End Function
        
        Public Overloads Sub addNodeToViewAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.addNodeToViewAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Reuses a single cached callback field for every addNodeToView async call on this
        ''' instance, created on first use.
        ''' </summary>
        Public Overloads Sub addNodeToViewAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.addNodeToViewOperationCompleted Is Nothing) Then
                Me.addNodeToViewOperationCompleted = AddressOf Me.OnaddNodeToViewOperationCompleted
            End If
            Me.InvokeAsync("addNodeToView", New Object() {String_1, String_2}, Me.addNodeToViewOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddNodeToViewOperationCompleted(ByVal arg As Object)
            ' Completion of addNodeToView is raised only if a handler is attached to
            ' addNodeToViewCompleted.
            If (Not (Me.addNodeToViewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addNodeToViewCompleted(Me, New addNodeToViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a NodeType and returns the NodeType that the server sends back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addNodeType(ByVal NodeType_1 As NodeType) As <System.Xml.Serialization.SoapElementAttribute("result")> NodeType
            ' SOAP encoding writes the NodeType into the request, and the returned NodeType is
            ' read back as a separate object.
            Dim results() As Object = Me.Invoke("addNodeType", New Object() {NodeType_1})
            Return CType(results(0),NodeType)
        End Function
        
        Public Function BeginaddNodeType(ByVal NodeType_1 As NodeType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addNodeType", New Object() {NodeType_1}, callback, asyncState)
        End Function
        
        Public Function EndaddNodeType(ByVal asyncResult As System.IAsyncResult) As NodeType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),NodeType)
        End Function
        
        Public Overloads Sub addNodeTypeAsync(ByVal NodeType_1 As NodeType)
            Me.addNodeTypeAsync(NodeType_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' The Nothing check runs on every call, but the delegate is created only the first time.
        ''' </summary>
        Public Overloads Sub addNodeTypeAsync(ByVal NodeType_1 As NodeType, ByVal userState As Object)
            If (Me.addNodeTypeOperationCompleted Is Nothing) Then
                Me.addNodeTypeOperationCompleted = AddressOf Me.OnaddNodeTypeOperationCompleted
            End If
            Me.InvokeAsync("addNodeType", New Object() {NodeType_1}, Me.addNodeTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddNodeTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.addNodeTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addNodeTypeCompleted(Me, New addNodeTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Parameter and returns a Parameter. The name is a type in this program's model,
        ''' not a keyword.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addParameter(ByVal Parameter_1 As Parameter) As <System.Xml.Serialization.SoapElementAttribute("result")> Parameter
            ' One argument, wrapped as the sole element of the parameter array.
            Dim results() As Object = Me.Invoke("addParameter", New Object() {Parameter_1})
            Return CType(results(0),Parameter)
        End Function
        
        Public Function BeginaddParameter(ByVal Parameter_1 As Parameter, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addParameter", New Object() {Parameter_1}, callback, asyncState)
        End Function
        
        Public Function EndaddParameter(ByVal asyncResult As System.IAsyncResult) As Parameter
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Parameter)
        End Function
        
        Public Overloads Sub addParameterAsync(ByVal Parameter_1 As Parameter)
            Me.addParameterAsync(Parameter_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion of this call is reported through addParameterCompleted, carrying the
        ''' userState passed here.
        ''' </summary>
        Public Overloads Sub addParameterAsync(ByVal Parameter_1 As Parameter, ByVal userState As Object)
            If (Me.addParameterOperationCompleted Is Nothing) Then
                Me.addParameterOperationCompleted = AddressOf Me.OnaddParameterOperationCompleted
            End If
            Me.InvokeAsync("addParameter", New Object() {Parameter_1}, Me.addParameterOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddParameterOperationCompleted(ByVal arg As Object)
            If (Not (Me.addParameterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addParameterCompleted(Me, New addParameterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes five strings, sent in the order String_1 to String_5, and returns a Rule.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addRule(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal String_4 As String, ByVal String_5 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Rule
            ' All five values are matched by position. Inserting or reordering a string in this
            ' array shifts every later value onto the wrong parameter name.
            Dim results() As Object = Me.Invoke("addRule", New Object() {String_1, String_2, String_3, String_4, String_5})
            Return CType(results(0),Rule)
        End Function
        
        Public Function BeginaddRule(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal String_4 As String, ByVal String_5 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same five-string order is repeated here. Each array that sends this operation
            ' needs the same order to stay consistent with addRule.
            Return Me.BeginInvoke("addRule", New Object() {String_1, String_2, String_3, String_4, String_5}, callback, asyncState)
        End Function
        
        Public Function EndaddRule(ByVal asyncResult As System.IAsyncResult) As Rule
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Rule)
        End Function
        
        Public Overloads Sub addRuleAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal String_4 As String, ByVal String_5 As String)
            Me.addRuleAsync(String_1, String_2, String_3, String_4, String_5, Nothing)
        End Sub
        
        ''' <summary>
        ''' The five strings and userState are forwarded to InvokeAsync, and the Rule later arrives
        ''' through addRuleCompleted.
        ''' </summary>
        Public Overloads Sub addRuleAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal String_4 As String, ByVal String_5 As String, ByVal userState As Object)
            If (Me.addRuleOperationCompleted Is Nothing) Then
                Me.addRuleOperationCompleted = AddressOf Me.OnaddRuleOperationCompleted
            End If
            Me.InvokeAsync("addRule", New Object() {String_1, String_2, String_3, String_4, String_5}, Me.addRuleOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddRuleOperationCompleted(ByVal arg As Object)
            If (Not (Me.addRuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addRuleCompleted(Me, New addRuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns a Boolean read from the "result" element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addRuleAssociation(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("addRuleAssociation", New Object() {String_1, String_2, String_3})
            ' With Option Strict Off, CType turns a Nothing result into False instead of throwing,
            ' so a missing value cannot be told apart from an explicit false.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginaddRuleAssociation(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addRuleAssociation", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        Public Function EndaddRuleAssociation(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Uses the same conversion as addRuleAssociation, so a Nothing reply also yields False
            ' on the asynchronous path.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub addRuleAssociationAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            Me.addRuleAssociationAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        Public Overloads Sub addRuleAssociationAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            If (Me.addRuleAssociationOperationCompleted Is Nothing) Then
                Me.addRuleAssociationOperationCompleted = AddressOf Me.OnaddRuleAssociationOperationCompleted
            End If
            Me.InvokeAsync("addRuleAssociation", New Object() {String_1, String_2, String_3}, Me.addRuleAssociationOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddRuleAssociationOperationCompleted(ByVal arg As Object)
            If (Not (Me.addRuleAssociationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addRuleAssociationCompleted(Me, New addRuleAssociationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes three strings and returns a User built from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addUser(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> User
            ' The three strings go out in parameter order. A SOAP fault from the server is thrown
            ' as a SoapException from this call.
            Dim results() As Object = Me.Invoke("addUser", New Object() {String_1, String_2, String_3})
            Return CType(results(0),User)
        End Function
        
        Public Function BeginaddUser(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addUser", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        Public Function EndaddUser(ByVal asyncResult As System.IAsyncResult) As User
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),User)
        End Function
        
        Public Overloads Sub addUserAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            Me.addUserAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        ''' <summary>
        ''' The pattern of the other Async methods: lazy callback, then InvokeAsync carrying the
        ''' three strings and userState.
        ''' </summary>
        Public Overloads Sub addUserAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            If (Me.addUserOperationCompleted Is Nothing) Then
                Me.addUserOperationCompleted = AddressOf Me.OnaddUserOperationCompleted
            End If
            Me.InvokeAsync("addUser", New Object() {String_1, String_2, String_3}, Me.addUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.addUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addUserCompleted(Me, New addUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes two strings and returns a DesignView.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function addView(ByVal String_1 As String, ByVal String_2 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignView
            ' Parameter order String_1, String_2 is fixed by the attributed signature above.
            Dim results() As Object = Me.Invoke("addView", New Object() {String_1, String_2})
            Return CType(results(0),DesignView)
        End Function
        
        Public Function BeginaddView(ByVal String_1 As String, ByVal String_2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addView", New Object() {String_1, String_2}, callback, asyncState)
        End Function
        
        Public Function EndaddView(ByVal asyncResult As System.IAsyncResult) As DesignView
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignView)
        End Function
        
        Public Overloads Sub addViewAsync(ByVal String_1 As String, ByVal String_2 As String)
            Me.addViewAsync(String_1, String_2, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the request and returns. addViewCompleted fires later on whatever context the
        ''' base class uses for completions.
        ''' </summary>
        Public Overloads Sub addViewAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal userState As Object)
            If (Me.addViewOperationCompleted Is Nothing) Then
                Me.addViewOperationCompleted = AddressOf Me.OnaddViewOperationCompleted
            End If
            Me.InvokeAsync("addView", New Object() {String_1, String_2}, Me.addViewOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddViewOperationCompleted(ByVal arg As Object)
            If (Not (Me.addViewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent addViewCompleted(Me, New addViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns a NodeRevision read from the "result" element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function bogusMethod() As <System.Xml.Serialization.SoapElementAttribute("result")> NodeRevision
            ' New Object(-1) {} has an upper bound of -1, so it is a zero-length array and the
            ' request carries no parameters.
            Dim results() As Object = Me.Invoke("bogusMethod", New Object(-1) {})
            Return CType(results(0),NodeRevision)
        End Function
        
        Public Function BeginbogusMethod(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same empty parameter array is passed, because the operation takes no arguments.
            Return Me.BeginInvoke("bogusMethod", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndbogusMethod(ByVal asyncResult As System.IAsyncResult) As NodeRevision
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),NodeRevision)
        End Function
        
        Public Overloads Sub bogusMethodAsync()
            ' With no arguments and no userState, this overload forwards Nothing as the state.
            Me.bogusMethodAsync(Nothing)
        End Sub
        
        Public Overloads Sub bogusMethodAsync(ByVal userState As Object)
            If (Me.bogusMethodOperationCompleted Is Nothing) Then
                Me.bogusMethodOperationCompleted = AddressOf Me.OnbogusMethodOperationCompleted
            End If
            ' Passes the empty parameter array together with the cached completion callback
            ' OnbogusMethodOperationCompleted and the caller's userState.
            Me.InvokeAsync("bogusMethod", New Object(-1) {}, Me.bogusMethodOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
