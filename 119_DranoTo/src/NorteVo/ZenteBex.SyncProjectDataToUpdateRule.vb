' Wraps a remote SOAP RPC service so the rest of the program can call its sync,
' ownership-transfer, check-in and update operations as ordinary methods on one
' SoapHttpClientProtocol instance. Each operation from syncProjectData through updateRule comes in
' four shapes that share one wire name: a blocking call through Invoke, a Begin/End pair over
' IAsyncResult, and an event-based Async overload pair. The Async pair routes completion through a
' per-operation delegate, created once and cached on the instance, into a typed Completed event.
' The blocking and End forms take the first element of the returned object array and cast it to
' the declared return type. CancelAsync stops event-based calls by their userState,
' IsLocalFileSystemWebService decides from a URL's host and port whether it names a local
' endpoint, and getLinkTypeAttributes has only a blocking form.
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
        ''' The empty action string plus RequestNamespace and ResponseNamespace set the RPC-encoded
        ''' envelope for this call. The base64Binary mark makes the byte array travel as base64 text
        ''' rather than as a list of numbers. Invoke, BeginInvoke and InvokeAsync all find this
        ''' method's metadata by its wire name. That is why these attributes also govern
        ''' BeginsyncProjectData and syncProjectDataAsync, which carry none of their own.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function syncProjectData(<System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")> ByVal arrayOfbyte_1 As Byte()) As <System.Xml.Serialization.SoapElementAttribute("result")> hashtable
            ' Invoke matches the string to this method by name and the object array to its
            ' parameters by position. Renaming the function or changing its parameters without
            ' updating this line breaks the call. It blocks until the response arrives and throws
            ' on a SOAP fault or a transport error.
            Dim results() As Object = Me.Invoke("syncProjectData", New Object() {arrayOfbyte_1})
            ' The return value is the first element of the results array. If the response
            ' deserializes to another type, CType throws InvalidCastException here.
            Return CType(results(0),hashtable)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking the caller. The callback fires when the
        ''' response is in, and asyncState rides along on the returned IAsyncResult. That
        ''' IAsyncResult must later be passed to EndsyncProjectData to obtain the result.
        ''' </summary>
        Public Function BeginsyncProjectData(ByVal arrayOfbyte_1 As Byte(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("syncProjectData", New Object() {arrayOfbyte_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits if the request begun by BeginsyncProjectData is still running. Any fault
        ''' from that request is thrown here, at End, rather than inside the callback.
        ''' </summary>
        Public Function EndsyncProjectData(ByVal asyncResult As System.IAsyncResult) As hashtable
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),hashtable)
        End Function
        
        ''' <summary>
        ''' Passing Nothing as userState gives up the ability to tell this call's completion apart
        ''' by its state, or to target it alone with CancelAsync.
        ''' </summary>
        Public Overloads Sub syncProjectDataAsync(ByVal arrayOfbyte_1 As Byte())
            Me.syncProjectDataAsync(arrayOfbyte_1, Nothing)
        End Sub
        
        Public Overloads Sub syncProjectDataAsync(ByVal arrayOfbyte_1 As Byte(), ByVal userState As Object)
            ' The completion delegate is built on the first async call and kept in a field on the
            ' instance. Every later call of this operation reuses it instead of creating a new
            ' one.
            If (Me.syncProjectDataOperationCompleted Is Nothing) Then
                Me.syncProjectDataOperationCompleted = AddressOf Me.OnsyncProjectDataOperationCompleted
            End If
            ' InvokeAsync returns at once. The library posts completion through the
            ' synchronization context that is current at this call, so a call started on a UI
            ' thread raises syncProjectDataCompleted back on that thread.
            Me.InvokeAsync("syncProjectData", New Object() {arrayOfbyte_1}, Me.syncProjectDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the library's untyped completion argument into the typed
        ''' syncProjectDataCompletedEventArgs and raises the event with this proxy as sender.
        ''' </summary>
        Private Sub OnsyncProjectDataOperationCompleted(ByVal arg As Object)
            ' syncProjectDataCompletedEvent is the hidden backing field VB creates for the event.
            ' Testing it skips building event args when no handler is attached, so the outcome of
            ' an unobserved call, including any error, is dropped.
            If (Not (Me.syncProjectDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is handed over as the raw object array. Error is set when the call
                ' failed, Cancelled reflects a CancelAsync, and UserState returns whatever was
                ' passed to syncProjectDataAsync.
                RaiseEvent syncProjectDataCompleted(Me, New syncProjectDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One string goes out and the SOAP-encoded result is read back as SASSyncData, using the
        ''' same request and response namespaces as the other operations here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function syncToLiveServer(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> SASSyncData
            ' A one-element array, because the remote operation takes a single string. Its
            ' position, not its name, is what the service receives.
            Dim results() As Object = Me.Invoke("syncToLiveServer", New Object() {String_1})
            Return CType(results(0),SASSyncData)
        End Function
        
        ''' <summary>
        ''' Non-blocking start of syncToLiveServer. The IAsyncResult it returns is the only handle
        ''' EndsyncToLiveServer accepts.
        ''' </summary>
        Public Function BeginsyncToLiveServer(ByVal String_1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("syncToLiveServer", New Object() {String_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks if needed, then unwraps and casts the first result exactly as syncToLiveServer
        ''' does.
        ''' </summary>
        Public Function EndsyncToLiveServer(ByVal asyncResult As System.IAsyncResult) As SASSyncData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),SASSyncData)
        End Function
        
        Public Overloads Sub syncToLiveServerAsync(ByVal String_1 As String)
            Me.syncToLiveServerAsync(String_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Each operation has its own cached delegate and completion handler. Completions of
        ''' syncToLiveServer calls therefore never reach syncProjectDataCompleted or any other
        ''' operation's event.
        ''' </summary>
        Public Overloads Sub syncToLiveServerAsync(ByVal String_1 As String, ByVal userState As Object)
            If (Me.syncToLiveServerOperationCompleted Is Nothing) Then
                Me.syncToLiveServerOperationCompleted = AddressOf Me.OnsyncToLiveServerOperationCompleted
            End If
            Me.InvokeAsync("syncToLiveServer", New Object() {String_1}, Me.syncToLiveServerOperationCompleted, userState)
        End Sub
        
        Private Sub OnsyncToLiveServerOperationCompleted(ByVal arg As Object)
            ' The event fires only while at least one handler is subscribed. Handlers attached
            ' after the response arrives see nothing.
            If (Not (Me.syncToLiveServerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent syncToLiveServerCompleted(Me, New syncToLiveServerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The three strings travel in declared order: String_1, then String_2, then String_3. The
        ''' service sees only positions, so swapping two arguments at a call site compiles but sends
        ''' the wrong values.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function transferOwner(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("transferOwner", New Object() {String_1, String_2, String_3})
            ' CType on a Nothing result yields False rather than throwing. For example, if
            ' results(0) is Nothing, transferOwner returns False, just as if the server had sent
            ' false.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The three strings go into the array in the same order as in transferOwner, since the
        ''' same wire operation is invoked.
        ''' </summary>
        Public Function BegintransferOwner(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("transferOwner", New Object() {String_1, String_2, String_3}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The same Nothing-to-False rule as the blocking form applies when the first result is
        ''' missing.
        ''' </summary>
        Public Function EndtransferOwner(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub transferOwnerAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String)
            Me.transferOwnerAsync(String_1, String_2, String_3, Nothing)
        End Sub
        
        ''' <summary>
        ''' The delegate cached here is used only for transferOwner completions. userState is stored
        ''' by the library until the call ends.
        ''' </summary>
        Public Overloads Sub transferOwnerAsync(ByVal String_1 As String, ByVal String_2 As String, ByVal String_3 As String, ByVal userState As Object)
            If (Me.transferOwnerOperationCompleted Is Nothing) Then
                Me.transferOwnerOperationCompleted = AddressOf Me.OntransferOwnerOperationCompleted
            End If
            Me.InvokeAsync("transferOwner", New Object() {String_1, String_2, String_3}, Me.transferOwnerOperationCompleted, userState)
        End Sub
        
        Private Sub OntransferOwnerOperationCompleted(ByVal arg As Object)
            ' With no transferOwnerCompleted handler, a Boolean result or error from the async
            ' call is never seen by anyone.
            If (Not (Me.transferOwnerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent transferOwnerCompleted(Me, New transferOwnerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Document_1 is SOAP-encoded from its serializable members. Only a Boolean comes back, so
        ''' any change the server makes to the document is not returned to the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function uncheckOutDocument(ByVal Document_1 As Document) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Shares the Document parameter type with updateDocument but uses a different wire
            ' name, so the two reach different remote operations.
            Dim results() As Object = Me.Invoke("uncheckOutDocument", New Object() {Document_1})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginuncheckOutDocument(ByVal Document_1 As Document, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("uncheckOutDocument", New Object() {Document_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' A missing result reads as False here, as in the blocking form.
        ''' </summary>
        Public Function EnduncheckOutDocument(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub uncheckOutDocumentAsync(ByVal Document_1 As Document)
            Me.uncheckOutDocumentAsync(Document_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' As with the other operations, the delegate field is filled on first use and reused after
        ''' that.
        ''' </summary>
        Public Overloads Sub uncheckOutDocumentAsync(ByVal Document_1 As Document, ByVal userState As Object)
            If (Me.uncheckOutDocumentOperationCompleted Is Nothing) Then
                Me.uncheckOutDocumentOperationCompleted = AddressOf Me.OnuncheckOutDocumentOperationCompleted
            End If
            Me.InvokeAsync("uncheckOutDocument", New Object() {Document_1}, Me.uncheckOutDocumentOperationCompleted, userState)
        End Sub
        
        Private Sub OnuncheckOutDocumentOperationCompleted(ByVal arg As Object)
            ' Building the event args is skipped when uncheckOutDocumentCompleted has no
            ' subscribers.
            If (Not (Me.uncheckOutDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent uncheckOutDocumentCompleted(Me, New uncheckOutDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The AccessEntry object is the only argument. The Boolean reply is the server's answer,
        ''' and a Nothing reply becomes False.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateAccessEntry(ByVal AccessEntry_1 As AccessEntry) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' The array holds one element, matching the single parameter of the remote operation.
            Dim results() As Object = Me.Invoke("updateAccessEntry", New Object() {AccessEntry_1})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginupdateAccessEntry(ByVal AccessEntry_1 As AccessEntry, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateAccessEntry", New Object() {AccessEntry_1}, callback, asyncState)
        End Function
        
        Public Function EndupdateAccessEntry(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub updateAccessEntryAsync(ByVal AccessEntry_1 As AccessEntry)
            Me.updateAccessEntryAsync(AccessEntry_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState given here comes back unchanged in updateAccessEntryCompletedEventArgs and is
        ''' the key CancelAsync uses to find this call.
        ''' </summary>
        Public Overloads Sub updateAccessEntryAsync(ByVal AccessEntry_1 As AccessEntry, ByVal userState As Object)
            If (Me.updateAccessEntryOperationCompleted Is Nothing) Then
                Me.updateAccessEntryOperationCompleted = AddressOf Me.OnupdateAccessEntryOperationCompleted
            End If
            Me.InvokeAsync("updateAccessEntry", New Object() {AccessEntry_1}, Me.updateAccessEntryOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateAccessEntryOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateAccessEntryCompleted(Me, New updateAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a DesignMapAccessEntry rather than an AccessEntry, under its own wire name. The
        ''' two access-entry operations are not interchangeable even if the objects look alike.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateDesignMapAccessEntry(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("updateDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginupdateDesignMapAccessEntry(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The End call must receive the IAsyncResult from BeginupdateDesignMapAccessEntry. Results
        ''' of other Begin calls belong to their own End methods.
        ''' </summary>
        Public Function EndupdateDesignMapAccessEntry(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub updateDesignMapAccessEntryAsync(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry)
            Me.updateDesignMapAccessEntryAsync(DesignMapAccessEntry_1, Nothing)
        End Sub
        
        Public Overloads Sub updateDesignMapAccessEntryAsync(ByVal DesignMapAccessEntry_1 As DesignMapAccessEntry, ByVal userState As Object)
            If (Me.updateDesignMapAccessEntryOperationCompleted Is Nothing) Then
                Me.updateDesignMapAccessEntryOperationCompleted = AddressOf Me.OnupdateDesignMapAccessEntryOperationCompleted
            End If
            Me.InvokeAsync("updateDesignMapAccessEntry", New Object() {DesignMapAccessEntry_1}, Me.updateDesignMapAccessEntryOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateDesignMapAccessEntryOperationCompleted(ByVal arg As Object)
            ' No work is done for an unobserved completion, and errors from such a call are lost.
            If (Not (Me.updateDesignMapAccessEntryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateDesignMapAccessEntryCompleted(Me, New updateDesignMapAccessEntryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the whole Document and reports success as a Boolean. The caller's Document_1 is
        ''' not updated from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateDocument(ByVal Document_1 As Document) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("updateDocument", New Object() {Document_1})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginupdateDocument(ByVal Document_1 As Document, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateDocument", New Object() {Document_1}, callback, asyncState)
        End Function
        
        Public Function EndupdateDocument(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub updateDocumentAsync(ByVal Document_1 As Document)
            Me.updateDocumentAsync(Document_1, Nothing)
        End Sub
        
        Public Overloads Sub updateDocumentAsync(ByVal Document_1 As Document, ByVal userState As Object)
            If (Me.updateDocumentOperationCompleted Is Nothing) Then
                Me.updateDocumentOperationCompleted = AddressOf Me.OnupdateDocumentOperationCompleted
            End If
            ' Same cached-delegate pattern. The first updateDocumentAsync call on an instance sets
            ' updateDocumentOperationCompleted.
            Me.InvokeAsync("updateDocument", New Object() {Document_1}, Me.updateDocumentOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateDocumentOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateDocumentCompleted(Me, New updateDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Two objects go out in one request, the Document first and the DocumentAttribute second.
        ''' That order must match what the remote operation reads.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateDocumentAttribute(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            ' Array order mirrors the parameter order. Both objects are serialized in the same
            ' envelope.
            Dim results() As Object = Me.Invoke("updateDocumentAttribute", New Object() {Document_1, DocumentAttribute_2})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginupdateDocumentAttribute(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateDocumentAttribute", New Object() {Document_1, DocumentAttribute_2}, callback, asyncState)
        End Function
        
        Public Function EndupdateDocumentAttribute(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub updateDocumentAttributeAsync(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute)
            Me.updateDocumentAttributeAsync(Document_1, DocumentAttribute_2, Nothing)
        End Sub
        
        Public Overloads Sub updateDocumentAttributeAsync(ByVal Document_1 As Document, ByVal DocumentAttribute_2 As DocumentAttribute, ByVal userState As Object)
            If (Me.updateDocumentAttributeOperationCompleted Is Nothing) Then
                Me.updateDocumentAttributeOperationCompleted = AddressOf Me.OnupdateDocumentAttributeOperationCompleted
            End If
            ' Both arguments are captured in the array at this call. The request is sent with the
            ' values they hold now.
            Me.InvokeAsync("updateDocumentAttribute", New Object() {Document_1, DocumentAttribute_2}, Me.updateDocumentAttributeOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateDocumentAttributeOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateDocumentAttributeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateDocumentAttributeCompleted(Me, New updateDocumentAttributeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' long_2 is boxed into the object array as a Long. Only arrayOfbyte_3 carries the
        ''' base64Binary mark, so the string and the number are encoded by their own types.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateFormattedDisplayText(ByVal String_1 As String, ByVal long_2 As Long, <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")> ByVal arrayOfbyte_3 As Byte()) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("updateFormattedDisplayText", New Object() {String_1, long_2, arrayOfbyte_3})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' This Begin form carries no SoapElementAttribute, yet the byte array is still sent as
        ''' base64. BeginInvoke reuses the metadata of updateFormattedDisplayText under the shared
        ''' wire name.
        ''' </summary>
        Public Function BeginupdateFormattedDisplayText(ByVal String_1 As String, ByVal long_2 As Long, ByVal arrayOfbyte_3 As Byte(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateFormattedDisplayText", New Object() {String_1, long_2, arrayOfbyte_3}, callback, asyncState)
        End Function
        
        Public Function EndupdateFormattedDisplayText(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub updateFormattedDisplayTextAsync(ByVal String_1 As String, ByVal long_2 As Long, ByVal arrayOfbyte_3 As Byte())
            Me.updateFormattedDisplayTextAsync(String_1, long_2, arrayOfbyte_3, Nothing)
        End Sub
        
        ''' <summary>
        ''' The three arguments are captured together with userState. The completion handler below
        ''' only forwards results and does not inspect them.
        ''' </summary>
        Public Overloads Sub updateFormattedDisplayTextAsync(ByVal String_1 As String, ByVal long_2 As Long, ByVal arrayOfbyte_3 As Byte(), ByVal userState As Object)
            If (Me.updateFormattedDisplayTextOperationCompleted Is Nothing) Then
                Me.updateFormattedDisplayTextOperationCompleted = AddressOf Me.OnupdateFormattedDisplayTextOperationCompleted
            End If
            Me.InvokeAsync("updateFormattedDisplayText", New Object() {String_1, long_2, arrayOfbyte_3}, Me.updateFormattedDisplayTextOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateFormattedDisplayTextOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateFormattedDisplayTextCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateFormattedDisplayTextCompleted(Me, New updateFormattedDisplayTextCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the store as the server sends it back. The result is a newly deserialized
        ''' KnowledgeStore, so callers who want the server's version must use the return value, not
        ''' KnowledgeStore_1.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore) As <System.Xml.Serialization.SoapElementAttribute("result")> KnowledgeStore
            Dim results() As Object = Me.Invoke("updateKnowledgeStore", New Object() {KnowledgeStore_1})
            Return CType(results(0),KnowledgeStore)
        End Function
        
        Public Function BeginupdateKnowledgeStore(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateKnowledgeStore", New Object() {KnowledgeStore_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The End form casts to KnowledgeStore as well. A response of another type throws
        ''' InvalidCastException here.
        ''' </summary>
        Public Function EndupdateKnowledgeStore(ByVal asyncResult As System.IAsyncResult) As KnowledgeStore
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),KnowledgeStore)
        End Function
        
        Public Overloads Sub updateKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore)
            Me.updateKnowledgeStoreAsync(KnowledgeStore_1, Nothing)
        End Sub
        
        Public Overloads Sub updateKnowledgeStoreAsync(ByVal KnowledgeStore_1 As KnowledgeStore, ByVal userState As Object)
            If (Me.updateKnowledgeStoreOperationCompleted Is Nothing) Then
                Me.updateKnowledgeStoreOperationCompleted = AddressOf Me.OnupdateKnowledgeStoreOperationCompleted
            End If
            Me.InvokeAsync("updateKnowledgeStore", New Object() {KnowledgeStore_1}, Me.updateKnowledgeStoreOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateKnowledgeStoreOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateKnowledgeStoreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateKnowledgeStoreCompleted(Me, New updateKnowledgeStoreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like updateKnowledgeStore, the updated DesignMapLinkType comes back as a separate
        ''' deserialized object rather than changes to the argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateLinkType(ByVal DesignMapLinkType_1 As DesignMapLinkType) As <System.Xml.Serialization.SoapElementAttribute("result")> DesignMapLinkType
            Dim results() As Object = Me.Invoke("updateLinkType", New Object() {DesignMapLinkType_1})
            Return CType(results(0),DesignMapLinkType)
        End Function
        
        Public Function BeginupdateLinkType(ByVal DesignMapLinkType_1 As DesignMapLinkType, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateLinkType", New Object() {DesignMapLinkType_1}, callback, asyncState)
        End Function
        
        Public Function EndupdateLinkType(ByVal asyncResult As System.IAsyncResult) As DesignMapLinkType
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DesignMapLinkType)
        End Function
        
        Public Overloads Sub updateLinkTypeAsync(ByVal DesignMapLinkType_1 As DesignMapLinkType)
            Me.updateLinkTypeAsync(DesignMapLinkType_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion of this call reaches only updateLinkTypeCompleted, through the delegate
        ''' cached for this operation.
        ''' </summary>
        Public Overloads Sub updateLinkTypeAsync(ByVal DesignMapLinkType_1 As DesignMapLinkType, ByVal userState As Object)
            If (Me.updateLinkTypeOperationCompleted Is Nothing) Then
                Me.updateLinkTypeOperationCompleted = AddressOf Me.OnupdateLinkTypeOperationCompleted
            End If
            Me.InvokeAsync("updateLinkType", New Object() {DesignMapLinkType_1}, Me.updateLinkTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateLinkTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateLinkTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateLinkTypeCompleted(Me, New updateLinkTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Parameter and returns the server's copy. The two are distinct objects after
        ''' deserialization.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateParameter(ByVal Parameter_1 As Parameter) As <System.Xml.Serialization.SoapElementAttribute("result")> Parameter
            Dim results() As Object = Me.Invoke("updateParameter", New Object() {Parameter_1})
            Return CType(results(0),Parameter)
        End Function
        
        Public Function BeginupdateParameter(ByVal Parameter_1 As Parameter, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateParameter", New Object() {Parameter_1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Casts the first result to Parameter. If the reply carries no value, the cast gives
        ''' Nothing rather than an exception.
        ''' </summary>
        Public Function EndupdateParameter(ByVal asyncResult As System.IAsyncResult) As Parameter
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Parameter)
        End Function
        
        Public Overloads Sub updateParameterAsync(ByVal Parameter_1 As Parameter)
            Me.updateParameterAsync(Parameter_1, Nothing)
        End Sub
        
        Public Overloads Sub updateParameterAsync(ByVal Parameter_1 As Parameter, ByVal userState As Object)
            If (Me.updateParameterOperationCompleted Is Nothing) Then
                Me.updateParameterOperationCompleted = AddressOf Me.OnupdateParameterOperationCompleted
            End If
            Me.InvokeAsync("updateParameter", New Object() {Parameter_1}, Me.updateParameterOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateParameterOperationCompleted(ByVal arg As Object)
            If (Not (Me.updateParameterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateParameterCompleted(Me, New updateParameterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Rule and gets back only a Boolean. A missing reply value is read as False.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function updateRule(ByVal Rule_1 As Rule) As <System.Xml.Serialization.SoapElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("updateRule", New Object() {Rule_1})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginupdateRule(ByVal Rule_1 As Rule, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateRule", New Object() {Rule_1}, callback, asyncState)
        End Function
        
        Public Function EndupdateRule(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub updateRuleAsync(ByVal Rule_1 As Rule)
            Me.updateRuleAsync(Rule_1, Nothing)
        End Sub
        
        ''' <summary>
        ''' The last event-based operation in this class, built the same way as the others: lazy
        ''' delegate, then InvokeAsync with the caller's userState.
        ''' </summary>
        Public Overloads Sub updateRuleAsync(ByVal Rule_1 As Rule, ByVal userState As Object)
            If (Me.updateRuleOperationCompleted Is Nothing) Then
                Me.updateRuleOperationCompleted = AddressOf Me.OnupdateRuleOperationCompleted
            End If
            Me.InvokeAsync("updateRule", New Object() {Rule_1}, Me.updateRuleOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateRuleOperationCompleted(ByVal arg As Object)
            ' updateRuleCompleted fires with the raw Results array. Error and Cancelled are copied
            ' from the library's argument.
            If (Not (Me.updateRuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateRuleCompleted(Me, New updateRuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base method by name and forwards to it unchanged. It cancels a pending
        ''' call started through one of the Async overloads with the same userState, and that call's
        ''' event args then carry the Cancelled flag.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as a local endpoint only when its host is literally localhost, in any
        ''' letter case, and its port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the String.Empty instance itself, returns False before any parsing is
            ' tried.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string.
            ' When no port is written, Port gives the scheme's default.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
        
        ''' <summary>
        ''' Only the blocking form exists for this operation. The result element is read as an array
        ''' of LinkTypeAttribute.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="com.evsator.server:ZenteBex", ResponseNamespace:="com.evsator.server:ZenteBex")>  _
        Public Function getLinkTypeAttributes(ByVal String_1 As String) As <System.Xml.Serialization.SoapElementAttribute("result")> LinkTypeAttribute()
            Dim results() As Object = Me.Invoke("getLinkTypeAttributes", New Object() {String_1})
            ' The first result must already be a LinkTypeAttribute array. A reply of any other
            ' type makes CType throw InvalidCastException, and a Nothing reply is returned as
            ' Nothing.
            Return CType(results(0),LinkTypeAttribute())
        End Function
        
    End Class
    
End Namespace
