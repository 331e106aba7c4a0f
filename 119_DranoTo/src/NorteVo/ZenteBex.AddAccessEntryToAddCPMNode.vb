' Wraps two remote SOAP RPC operations: one sends an access entry and gets back a success flag,
' and the other sends a tree node and gets back the node the server returns. Each operation can be
' called three ways: as a blocking call, as a Begin/End pair where End takes the IAsyncResult from
' the matching Begin, or as an event-based Async call. The Async path keeps one completion
' delegate per operation, built on first use and then reused. Every path sends its argument as a
' one-element object array and reads the reply from the first result slot.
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
        ''' The RPC attribute with these request and response namespaces makes the base protocol
        ''' encode the call as SOAP RPC, and the response element named "result" is what arrives in
        ''' results(0).
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:K"& _ 
            "NService")>  _
        Public Function addAccessEntry(ByVal AccessEntry_1 As AccessEntry) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("addAccessEntry", New Object() {AccessEntry_1})
            ' CType throws if the first slot holds something that cannot convert to Boolean, and
            ' no check is made before it.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginaddAccessEntry(ByVal AccessEntry_1 As AccessEntry, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addAccessEntry", New Object() {AccessEntry_1}, callback, asyncState)
        End Function
        
        Public Function EndaddAccessEntry(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke blocks until the reply arrives, and it should get the IAsyncResult
            ' returned by BeginaddAccessEntry.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub addAccessEntryAsync(ByVal AccessEntry_1 As AccessEntry)
            Me.addAccessEntryAsync(AccessEntry_1, Nothing)
        End Sub
        
        Public Overloads Sub addAccessEntryAsync(ByVal AccessEntry_1 As AccessEntry, ByVal userState As Object)
            ' The delegate is created once, on the first Async call, so later calls reuse the same
            ' instance.
            If (Me.addAccessEntryOperationCompleted Is Nothing) Then
                Me.addAccessEntryOperationCompleted = AddressOf Me.OnaddAccessEntryOperationCompleted
            End If
            Me.InvokeAsync("addAccessEntry", New Object() {AccessEntry_1}, Me.addAccessEntryOperationCompleted, userState)
        End Sub
        
        Private Sub OnaddAccessEntryOperationCompleted(ByVal arg As Object)
            ' With no subscriber, the completion is dropped silently, including any error it
            ' carries.
            If (Not (Me.addAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed on in the event args rather than thrown, so
                ' handlers should check them before reading the result.
                RaiseEvent addAccessEntryCompleted(Me, New addAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:K"& _ 
            "NService")>  _
        Public Function addCPMNode(ByVal CPMTreeNode_1 As CPMTreeNode) As <System.Xml.Serialization.SoapElementAttribute("result")> CPMTreeNode
            Dim results() As Object = Me.Invoke("addCPMNode", New Object() {CPMTreeNode_1})
            ' A Nothing reply comes back as Nothing, because CType to a class type allows it.
            Return CType(results(0),CPMTreeNode)
        End Function
        
        Public Function BeginaddCPMNode(ByVal CPMTreeNode_1 As CPMTreeNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("addCPMNode", New Object() {CPMTreeNode_1}, callback, asyncState)
        End Function
        
        Public Function EndaddCPMNode(ByVal asyncResult As System.IAsyncResult) As CPMTreeNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CPMTreeNode)
        End Function
        
        Public Overloads Sub addCPMNodeAsync(ByVal CPMTreeNode_1 As CPMTreeNode)
            ' With userState set to Nothing, handlers cannot tell overlapping calls apart.
            Me.addCPMNodeAsync(CPMTreeNode_1, Nothing)
        End Sub
        
        Public Overloads Sub addCPMNodeAsync(ByVal CPMTreeNode_1 As CPMTreeNode, ByVal userState As Object)
            If (Me.addCPMNodeOperationCompleted Is Nothing) Then
                Me.addCPMNodeOperationCompleted = AddressOf Me.OnaddCPMNodeOperationCompleted
            End If
            Me.InvokeAsync("addCPMNode", New Object() {CPMTreeNode_1}, Me.addCPMNodeOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
