' Builds document-attribute search criteria as a bindable list of search expressions, turns them
' into a request object and runs the search. KNDocumentSearchCriteria holds the project and match
' flags plus a list of KNSearchExpression items that a grid can add, edit and remove through
' IBindingList. Stub copies the flags and project ID into a new request object and serializes the
' list into a single expr element through GetExpressionsXML. Search hands the whole criteria
' object to Startup.g_client.SearchDocumentAttribute and copies the returned documents. Each
' KNSearchExpression holds one term and implements IEditableObject to snapshot and restore its
' fields, and IDataErrorInfo to report the first missing field.
Option Explicit On 

Imports System.ComponentModel
Imports DranoTo.KNSystem

''' <summary>
''' Items live in the CollectionBase inner List; ListChanged is raised only for clear, remove and
''' replace, since no insert override is present.
''' </summary>
Public Class KNDocumentSearchCriteria
    Inherits CollectionBase
    Implements IBindingList
    Private m_Project As KNProject
    Private m_WholeWord As Boolean
    Private m_caseSensitive As Boolean
    Private m_IncludeSubprojects As Boolean
    Public Property Project() As KNProject
        Get
            Project = m_Project
        End Get
        Set(ByVal Value As KNProject)
            m_Project = Value
        End Set
    End Property
    Public Property WholeWord() As Boolean
        Get
            WholeWord = m_WholeWord
        End Get
        Set(ByVal Value As Boolean)
            m_WholeWord = Value
        End Set
    End Property
    Public Property CaseSensitive() As Boolean
        Get
            CaseSensitive = m_caseSensitive
        End Get
        Set(ByVal Value As Boolean)
            m_caseSensitive = Value
        End Set
    End Property
    Public Property IncludeSubProjects() As Boolean
        Get
            IncludeSubProjects = m_IncludeSubprojects
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeSubprojects = Value
        End Set
    End Property

    ''' <summary>
    ''' A new request object is built on every read, so changes to the criteria after a read are not
    ''' reflected in an earlier result; with no project the store ID is sent as an empty string.
    ''' </summary>
    Public ReadOnly Property Stub() As DranoTo.NorteVo.DocumentAttributeSearchCriteria
        Get
            Dim Criteria As New DranoTo.NorteVo.DocumentAttributeSearchCriteria

            With Criteria
                .caseSensitive = m_caseSensitive
                .includeSubprojects = m_IncludeSubprojects
                .wholeWord = m_WholeWord
                If m_Project Is Nothing Then
                    .knowledgeStoreID = ""
                Else
                    .knowledgeStoreID = m_Project.ID
                End If
                
                .expression = GetExpressionsXML()
            End With

            Return Criteria
        End Get
    End Property


    ''' <summary>
    ''' Any exception from the inner list, such as an out-of-range index, is swallowed, so a bad
    ''' index yields Nothing instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As KNSearchExpression
        Get
            Try
                Item = List.Item(index)
            Catch ex As Exception
            End Try
        End Get
    End Property
    '--------------------------------------------------------------------
    Friend Sub AddIndex(ByVal property1 As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub
    ''' <summary>
    ''' The new expression starts with mIsNew True, so a CancelEdit before any EndEdit makes it
    ''' raise RemoveMe.
    ''' </summary>
    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Dim s As New KNSearchExpression()
        List.Add(s)
        Return s
    End Function

    Friend ReadOnly Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
        Get
            Return True
        End Get

    End Property

    Friend ReadOnly Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
        Get
            Return True
        End Get

    End Property

    Friend ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
        Get
            Return True
        End Get

    End Property

    Friend Sub ApplySort(ByVal property1 As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort

    End Sub

    Friend Function Find(ByVal property1 As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find

    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
        Get
            Return False
        End Get

    End Property

    Friend Sub RemoveIndex(ByVal property1 As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

    End Sub

    Friend Sub RemoveSort() Implements System.ComponentModel.IBindingList.RemoveSort

    End Sub

    Friend ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection
        Get
        End Get
    End Property

    Friend ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty
        Get
        End Get
    End Property

    Friend ReadOnly Property SupportsChangeNotification() As Boolean Implements System.ComponentModel.IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get

    End Property

    Friend ReadOnly Property SupportsSearching() As Boolean Implements System.ComponentModel.IBindingList.SupportsSearching
        Get
            Return False
        End Get

    End Property

    Friend ReadOnly Property SupportsSorting() As Boolean Implements System.ComponentModel.IBindingList.SupportsSorting
        Get
            Return False
        End Get

    End Property
    ''' <summary>
    ''' Reset tells bound controls to reload the whole list; the index is ignored for this change
    ''' type.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.Reset, 0))
    End Sub
    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemDeleted, index))
    End Sub
    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemChanged, index))
    End Sub
    ''' <summary>
    ''' Terms are joined into left-nested groups named by OperatorString, and the first term's
    ''' operator is never used as a group name. For terms A, B, C with operators x, y, y the result
    ''' is &lt;expr&gt;&lt;y&gt;ABC&lt;/y&gt;&lt;/expr&gt;; with x, y, z it is
    ''' &lt;expr&gt;&lt;z&gt;&lt;y&gt;AB&lt;/y&gt;C&lt;/z&gt;&lt;/expr&gt;. A single term gives
    ''' &lt;expr&gt;A&lt;/expr&gt;, and an empty list gives &lt;expr&gt;&lt;/expr&gt;.
    ''' </summary>
    Private Function GetExpressionsXML() As String
        Dim i As Integer
        Dim Exp As KNSearchExpression
        Dim result As String = ""
        Dim op As String = ""
        For i = 0 To List.Count - 1
            Exp = List(i)
            If i = 0 Then
                op = ""
                result = Exp.XML
            ElseIf i = 1 Then
                ' The second term's operator opens the first group, which takes in the first two
                ' terms.
                op = Exp.OperatorString

                result = result & Exp.XML
            ElseIf op = Exp.OperatorString Then
                result = result & Exp.XML
            Else

                ' The operator has changed, so everything built so far is wrapped as one closed
                ' group, which becomes the first child of the next group.
                result = "<" & op & ">" & result & "</" & op & ">"
                op = Exp.OperatorString

                result = result & Exp.XML

            End If
        Next
        ' Closes the last open group, so with two or more terms a grouping element is always the
        ' outermost one inside <expr>.
        If List.Count > 1 Then
            result = "<" & op & ">" & result & "</" & op & ">"
        End If
        Return "<expr>" & result & "</expr>"
    End Function
    ''' <summary>
    ''' Each returned document is added, so the result holds the same documents in the same order as
    ''' the client returned them; For Each casts every element to KNDocument.
    ''' </summary>
    Public Function Search() As ArrayList
        Dim searchResults As New ArrayList
        Dim candidates As ArrayList

        candidates = Startup.g_client.SearchDocumentAttribute(Me)
        Dim doc As KNDocument
        Dim Include As Boolean
        ' The loop variable is typed KNDocument, so an element of another type would throw
        ' InvalidCastException.
        For Each doc In candidates
            Include = True
            If Include Then searchResults.Add(doc)
        Next
        Return searchResults
    End Function
    ''' <summary>
    ''' Raised only by the clear, remove and set overrides above.
    ''' </summary>
    Public Event ListChanged As ComponentModel.ListChangedEventHandler Implements System.ComponentModel.IBindingList.ListChanged
End Class
''' <summary>
''' One search term: an attribute type, an operator used as an XML element name, a value and a
''' linker.
''' </summary>
Public Class KNSearchExpression
    Implements IEditableObject
    Implements System.ComponentModel.IDataErrorInfo
    Structure ExpressionData
        Public Linker As String
        Public OperatorType As String
        Public Value As String
        Public Attribute As String
    End Structure

    ''' <summary>
    ''' Linker defaults to "And"; it is not written into XML but is checked by Error and compared by
    ''' EndEdit.
    ''' </summary>
    Private m_Linker As String = "And"
    Property Linker() As String
        Get
            Return m_Linker
        End Get
        Set(ByVal Value As String)

            m_Linker = Value
        End Set
    End Property
    Private m_OperatorString As String = ""
    Property OperatorString() As String
        Get
            Return m_OperatorString
        End Get
        Set(ByVal Value As String)
            m_OperatorString = Value
        End Set
    End Property
    Private m_AttributeType As NorteVo.DocumentAttributeType
    Property AttributeName() As String
        Get
            If m_AttributeType Is Nothing Then Return ""
            Return m_AttributeType.name
        End Get
        Set(ByVal Value As String)
            ' The name is resolved to an attribute type object, and the getter reads the name back
            ' from that object, so it can differ from the string that was set and is empty while
            ' the type is Nothing.
            m_AttributeType = GetDocumentAttributeType(Value)
        End Set
    End Property
    Private m_Value As String = ""
    Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property
    Overrides Function ToString() As String
        ' The text stays empty until both an attribute type and an operator are set.
        If m_AttributeType Is Nothing Then Return ""
        If Len(OperatorString) = 0 Then Return ""
        Return m_AttributeType.name & " " & OperatorString & " " & Value
    End Function

    ''' <summary>
    ''' OperatorString becomes the element name and Value goes in XML-escaped. Without an attribute
    ''' type the term is empty.
    ''' </summary>
    ReadOnly Property XML() As String
        Get
            If m_AttributeType Is Nothing Then Return ""
            Return "<term>" & _
            " <phrase>" & System.Security.SecurityElement.Escape(Value) & "</phrase><" & OperatorString & " attributeid=" & _
            m_AttributeType.id & "/></term>"
        End Get
    End Property

    Dim mDataStore As ExpressionData
    Friend Event RemoveMe(ByVal sender As KNSearchExpression)
    Friend Event AfterChange(ByVal sender As KNSearchExpression)

    Dim mEditing As Boolean = False 'to know when we're editing or not
    'bookmark variables
    Dim mOldLinker As String
    Dim mOldValue As String
    Dim mOldOp As String
    Dim mOldType As NorteVo.DocumentAttributeType
    Dim mIsNew As Boolean = True

    ''' <summary>
    ''' Repeated BeginEdit calls, as grids make, keep the first snapshot so CancelEdit can still
    ''' return to the values from before the edit began.
    ''' </summary>
    Friend Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        'store the current field values if
        'we aren't already editing
        If Not mEditing Then

            mEditing = True
            'cache the values
            mOldLinker = Me.Linker
            mOldValue = Me.Value
            mOldOp = Me.OperatorString
            mOldType = m_AttributeType
        End If
    End Sub

    Friend Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        'just revert back to the original values
        'we cached in BeginEdit
        If mEditing Then
            Me.Linker = mOldLinker
            Me.Value = mOldValue
            Me.OperatorString = mOldOp
            ' The type object is restored directly instead of through AttributeName, so it is the
            ' same instance and no lookup by name is repeated.
            m_AttributeType = mOldType
        End If
        mEditing = False

        ' Only the first cancel after creation raises RemoveMe, because mIsNew is cleared here and
        ' also by EndEdit.
        If mIsNew Then
            'if this was a new item, then the cancel
            'means we need to remove it from the list
            'alert anyone who cares
            mIsNew = False
            RaiseEvent RemoveMe(Me)
        End If
    End Sub

    ''' <summary>
    ''' AfterChange fires only when some field differs from the BeginEdit snapshot. Without a prior
    ''' BeginEdit the snapshot strings are Nothing, which VB compares as empty, so a default Linker
    ''' of "And" counts as changed and the event fires.
    ''' </summary>
    Friend Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
        Dim TriggerEvent As Boolean
        mEditing = False
        mIsNew = False

        TriggerEvent = ((mOldLinker <> Linker) Or _
                        (mOldOp <> OperatorString) Or _
                        (mOldValue <> Value) Or _
                        (Not (m_AttributeType Is mOldType)))
        ' The type is compared by reference, so a different instance with the same name still
        ' counts as a change.
        If TriggerEvent Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub


    ''' <summary>
    ''' Checks run in a fixed order and the first missing field wins; a new expression with Linker
    ''' "And", an empty operator and an empty value reports strNameRequired.
    ''' </summary>
    Friend ReadOnly Property [Error]() As String Implements ComponentModel.IDataErrorInfo.Error
        Get
            If OperatorString.Length = 0 Then Return GetLocalizedString("strNameRequired")
            If Value.Length = 0 Then Return GetLocalizedString("strValueRequired")
            If Linker.Length = 0 Then Return GetLocalizedString("strLinkerRequired")
            If m_AttributeType Is Nothing Then Return GetLocalizedString("strTypeRequired")
            Return ""
        End Get

    End Property

    ''' <summary>
    ''' Per-column errors are always empty, so only the row-level Error message is shown to a bound
    ''' grid.
    ''' </summary>
    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
        Get
            Return ""
        End Get

    End Property
End Class
