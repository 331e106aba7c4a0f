''' <summary>
''' Two data-bindable collections are defined here, both built on CollectionBase and IBindingList.
''' KNParameters holds the parameters of one node. Its Add copies each parameter, skips IDs already
''' stored, and registers parameters whose ID is "KNDB0" through the client, which supplies their
''' real ID. Every stored parameter is wired in OnInsertComplete, so its RemoveMe event removes it
''' and its AfterChange is relayed to the collection. KNDocumentSearchCriteria holds search
''' expressions and search options, turns them into an XML query inside a request object, and runs
''' the search through the client.
''' </summary>
<CLSCompliant(True)> _
Public Class KNParameters
    Inherits CollectionBase
    Implements System.ComponentModel.IBindingList

    Public Sub New()
        ' Starts False, so AllowNew and AllowRemove report True until a caller marks this as a
        ' default parameter list.
        IsDefaultParamsList = False
    End Sub

    ''' <summary>
    ''' Has also checks this node's ConditionParameter, and Clone passes the same Node value on to
    ''' its copy.
    ''' </summary>
    Public Property Node() As DranoTo.KNNode
        Get
            Node = m_node
        End Get
        Set(ByVal Value As DranoTo.KNNode)
            m_node = Value
        End Set
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As DranoTo.KNParameter
        Get
            Try
                ' An index outside 0..Count-1, such as -1 or Count, returns Nothing instead of
                ' throwing.
                If index < 0 OrElse index >= List.Count Then
                    Return Nothing
                Else
                    Return CType(List.Item(index), DranoTo.KNParameter)
                End If
            Catch e As System.Exception

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Both Item overloads are Default, so Me(0) resolves to the position lookup and Me("P1")
    ''' resolves to this search. It scans in list order and returns the first parameter whose ID
    ''' matches, or Nothing when none does.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal in_ID As String) As DranoTo.KNParameter
        Get
            For Each para As DranoTo.KNParameter In Me
                If para.ID = in_ID Then
                    Return para
                End If
            Next
            Return Nothing
        End Get
    End Property


    Public Sub Remove(ByVal para As DranoTo.KNParameter)
        Try


            ' Add stores clones, so the caller's instance is often not in the list. In that case
            ' List.Remove throws, and the catch falls back to removing the stored parameter with
            ' the same ID.
            List.Remove(para)


        Catch ex As Exception
            'if para is not in this collection
            'then remove child with same id
            Dim orgin_Para As DranoTo.KNParameter = Me(para.ID)
            If Not orgin_Para Is Nothing Then
                List.Remove(orgin_Para)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handler for each stored parameter's RemoveMe event. OnInsertComplete attaches it and
    ''' OnRemoveComplete detaches it.
    ''' </summary>
    Private Sub RemoveChild(ByVal Child As DranoTo.KNParameter)
        List.Remove(Child)
    End Sub

    Public Function Has(ByVal in_ID As String) As Boolean
        ' True when a stored parameter has this ID, or when the ID belongs to the node's condition
        ' parameter even though that parameter is not in the list. ExcludeParameters therefore
        ' also drops the condition parameter.
        Has = Not Me(in_ID) Is Nothing
        If Not Has Then
            If Not (m_node Is Nothing) AndAlso m_node.ConditionParameter IsNot Nothing Then
                Has = m_node.ConditionParameter.ID = in_ID
            End If
        End If
    End Function

    Public Function HasInParameters() As Boolean
        For Each para As DranoTo.KNParameter In Me
            ' The direction is upper-cased first, so "in", "In" and "IN" all count.
            If (UCase(para.Direction) = "IN") Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function HasOutParameters() As Boolean
        For Each para As DranoTo.KNParameter In Me
            ' Same case-insensitive test as HasInParameters, this time for "OUT".
            If (para.Direction.ToUpper = "OUT") Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetByName(in_name As String) As DranoTo.KNParameter
        For Each param As DranoTo.KNParameter In Me
            ' Returns the first parameter with this name, or Nothing.
            If param.Name = in_name Then
                Return param
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps the parameters whose Name is absent from in_subCollection. Each one goes through Add,
    ''' so the result holds copies, any "KNDB0" parameter is registered with the client, and the
    ''' result has no Node.
    ''' </summary>
    Public Function ExcludeParametersByName(in_subCollection As DranoTo.KNParameters) As DranoTo.KNParameters
        Dim ret As DranoTo.KNParameters = New DranoTo.KNParameters
        For Each para As DranoTo.KNParameter In Me
            If in_subCollection.GetByName(para.Name) Is Nothing Then
                ret.Add(para)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Same as ExcludeParametersByName but matched on ID through Has, so an ID equal to the
    ''' sub-collection node's condition parameter is also excluded.
    ''' </summary>
    Public Function ExcludeParameters(ByVal in_subCollection As DranoTo.KNParameters) As DranoTo.KNParameters
        Dim ret As DranoTo.KNParameters = New DranoTo.KNParameters
        For Each para As DranoTo.KNParameter In Me
            If Not in_subCollection.Has(para.ID) Then
                ret.Add(para)
            End If
        Next
        Return ret
    End Function

    Public Function EqualsTo(ByVal in_paras As DranoTo.KNParameters) As Boolean
        ' Different counts can never match, so this cheap check comes before the ID lookups.
        If Count <> in_paras.Count Then
            Return False
        End If

        For Each para As DranoTo.KNParameter In Me
            ' Each parameter is paired with the other collection's parameter by ID. Position in
            ' the list does not matter.
            Dim other As DranoTo.KNParameter = in_paras(para.ID)
            If other Is Nothing Then
                Return False
            End If
            ' Only Name, Value and Unit are compared, not Direction or Reference. Or evaluates all
            ' three comparisons. Example: same ID, name and value, but units "mm" and "in" gives
            ' False.
            If (para.Name <> other.Name Or _
               para.Value <> other.Value Or _
               para.Unit <> other.Unit) Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Function Clone() As DranoTo.KNParameters
        Dim copy As DranoTo.KNParameters = New DranoTo.KNParameters
        For Each para As DranoTo.KNParameter In Me
            ' Going through Add clones every parameter again and sends any "KNDB0" parameter to
            ' the client, so the copy owns new parameter objects.
            copy.Add(para)
        Next
        copy.Node = m_node

        Return copy
    End Function

    Public Function Add(ByVal in_para As DranoTo.KNParameter) As Integer
        'Here, if we want to change value of a component
        'In work bench ,
        'we have to change definition of this component, first
        ',if we do not, the value of ohter children, which
        'refer to same component , also changes
        Dim new_para As DranoTo.KNParameter
        ' A parameter with the ID "KNDB0" is first sent to the client with AddParameter. The
        ' stored clone then takes the ID the client returns, so it is never stored as "KNDB0".
        If (in_para.ID = "KNDB0") Then
            Dim db_para As DranoTo.KNParameter = g_client().AddParameter(in_para)
            new_para = in_para.Clone()
            new_para.ID = db_para.ID
        Else
            ' IDs stay unique on this path. Adding "P1" a second time returns the first one's
            ' index and leaves Count unchanged.
            new_para = Me(in_para.ID)
            If new_para Is Nothing Then
                new_para = in_para.Clone()
            Else
                Return List.IndexOf(new_para)
            End If
        End If
        ' This hooks the caller's original instance, not the stored clone, so edits to the
        ' original also raise this collection's AfterChange. The clone itself is hooked in
        ' OnInsertComplete.
        AddHandler in_para.AfterChange, AddressOf AfterParameterChange

        ' The back-reference is set before List.Add so the parameter already points here when
        ' OnInsertComplete and ListChanged listeners run.
        new_para.Parameters = Me

        Return List.Add(new_para)
    End Function

    Public Function AddReference(ByVal in_para As DranoTo.KNParameter) As Integer
        ' Unlike Add, the given instance itself is stored, with no cloning, no ID duplicate check
        ' and no client call.
        in_para.Parameters = Me
        Return List.Add(in_para)
    End Function

    ''' <summary>
    ''' if in_newPara is referenced, it includes sub-parameters, too 
    ''' </summary>
    ''' <param name="in_paraID"></param>
    ''' <param name="in_newPara"></param>
    ''' <remarks></remarks>
    Public Sub AssignParameter(ByVal in_paraID As String, ByVal in_newPara As DranoTo.KNParameter)
        Dim para As DranoTo.KNParameter = Me(in_paraID)

        If Not para Is Nothing Then
            ' Add returns either the new clone's index or the index of an existing parameter with
            ' the same ID. Reading Me(index).ID therefore gives the ID actually stored, which for
            ' a "KNDB0" parameter is the one the client assigned.
            Dim index As Integer = Me.Add(in_newPara)
            para.ReferenceID = Me(index).ID
            ' The unit is cleared on the referencing parameter. If no parameter has in_paraID,
            ' nothing is added at all.
            para.Unit = ""

        End If
    End Sub

    ''' <summary>
    ''' if in_newPara is referenced, it includes sub-parameters, too 
    ''' </summary>
    ''' <param name="in_newPara"></param>
    ''' <remarks></remarks>
    Public Function UpdateCADParameter(ByVal in_newPara As DranoTo.KNParameter) As Boolean
        Dim ret As Boolean = True
        ' Only the first parameter is handled, so this collection is treated as holding at most
        ' one CAD parameter.
        Dim para As DranoTo.KNParameter = Me(0)

        If para Is Nothing Then
            ' On an empty list the new parameter is added first, and the Reference check below
            ' then runs on the stored copy.
            Dim index As Integer = Me.Add(in_newPara)
            para = Me(index)
        Else
            ' When both value and unit already match, nothing changes and False is returned. And
            ' evaluates both comparisons.
            If in_newPara.Value = para.Value And _
               in_newPara.Unit = para.Unit Then
                Return False
            End If
        End If


        If Not para Is Nothing Then
            If para.Reference <> "" Then
                ' A parameter that already has a Reference is overwritten only if the user answers
                ' Yes. The prompt shows the old value and unit next to the new ones. Answering No
                ' leaves it unchanged and returns False.
                If KNMsgBox("OverwriteCAD", MsgBoxStyle.YesNo, para.Value, para.Unit, in_newPara.Value, in_newPara.Unit) = MsgBoxResult.Yes Then
                    para.ID = in_newPara.ID
                    para.Value = in_newPara.Value
                    para.Name = in_newPara.Name
                    para.Unit = in_newPara.Unit
                    para.Direction = "Out"
                Else
                    ret = False
                End If
            Else
                ' Without a Reference, only the reference is copied and the direction is set to
                ' "Out". Value, Name and Unit stay as they were.
                para.Reference = in_newPara.Reference
                para.Direction = "Out"
            End If
        End If

        Return ret
    End Function

    Public Sub Update(ByVal in_para As DranoTo.KNParameter, ByVal in_newPara As DranoTo.KNParameter)
        Dim new_value As String

        ' With a ReferenceID, the new value becomes the Name of that referenced parameter, which
        ' must be in this collection. Otherwise it is the literal Value.
        If in_newPara.ReferenceID <> "" Then
            new_value = Me(in_newPara.ReferenceID).Name
        Else
            new_value = in_newPara.Value
        End If


        ' Example: ID "P1" renamed from "A" to "B" calls UpdateParameter and leaves Unit
        ' unchanged. A "KNDB0" parameter, or one whose name is unchanged, gets Name and Unit
        ' copied locally with no client call.
        If in_para.ID <> "KNDB0" And in_para.Name <> in_newPara.Name Then
            in_para.Name = in_newPara.Name
            g_client().UpdateParameter(in_para)
        Else
            in_para.Name = in_newPara.Name
            in_para.Unit = in_newPara.Unit
        End If

        ' These are assigned after the client call, so UpdateParameter still sees the old Value,
        ' Direction and Reference.
        in_para.Value = new_value
        in_para.Direction = in_newPara.Direction
        in_para.Reference = in_newPara.Reference

    End Sub

    ''' <summary>
    ''' Joins names with a bare comma, giving for example "L,W,H". An empty collection gives "".
    ''' </summary>
    Public Function AllNames() As String
        Dim ret As String = ""
        Dim index As Integer = 0

        For Each para As DranoTo.KNParameter In Me
            If index = 0 Then
                ret = para.Name
            Else
                ret = ret & "," & para.Name
            End If
            index += 1
        Next

        Return ret
    End Function

    Public Function FindDuplicateName() As String
        ' With Count 0 this declares an empty array, the compare loop runs zero times, and "" is
        ' returned.
        Dim strSort(Count - 1) As String
        Dim para As DranoTo.KNParameter
        Dim i As Integer = 0

        For Each para In Me
            strSort(i) = para.Name
            i += 1
        Next

        ' Sorting lets duplicates be found by comparing neighbours only. Example: "Len", "wid" and
        ' "LEN" sort with "Len" and "LEN" next to each other, and the upper-case comparison
        ' matches them.
        Array.Sort(strSort)
        For i = 0 To Count - 2
            If (strSort(i).ToUpper() = strSort(i + 1).ToUpper()) Then
                ' Returns whichever of the matching pair sorts first.
                Return strSort(i)
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Relays a child parameter's AfterChange as this collection's own event, for both stored
    ''' clones and originals hooked in Add.
    ''' </summary>
    Private Sub AfterParameterChange(ByVal in_para As DranoTo.KNParameter)
        RaiseEvent AfterChange(in_para)
    End Sub


    Friend Event AfterChange(ByVal in_para As DranoTo.KNParameter)


    ''' <summary>
    ''' Raised from the On*Complete overrides below, so bound controls refresh after inserts,
    ''' removals, sets and clears.
    ''' </summary>
    Friend Event ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Implements System.ComponentModel.IBindingList.ListChanged

    Friend Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub

    ''' <summary>
    ''' Creates a blank parameter for a bound grid and stores it directly, skipping Add's cloning,
    ''' ID check and client registration.
    ''' </summary>
    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Dim para As New DranoTo.KNParameter
        para.Parameters = Me
        List.Add(para)
        Return para
    End Function

    Friend ReadOnly Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
        Get
            ' A default parameter list refuses new rows and removals from bound controls.
            Return Not IsDefaultParamsList
        End Get
    End Property

    Friend ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
        Get
            Return Not IsDefaultParamsList
        End Get
    End Property

    Friend Sub ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort

    End Sub

    Friend Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find

    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
        Get
            ' IsSorted, SupportsSorting and SupportsSearching all report False, which tells
            ' binding consumers not to use the sort and find members.
            Return False
        End Get
    End Property

    Friend Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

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

    Protected Overrides Sub OnClearComplete()
        ' Clear reports a Reset so bound views reload the whole list.
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, 0))
    End Sub

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        Dim para As DranoTo.KNParameter = CType(value, DranoTo.KNParameter)
        ' This runs for every insertion path (Add, AddReference, AddNew and IList.Insert), so each
        ' stored parameter can remove itself and report changes.
        AddHandler para.RemoveMe, AddressOf RemoveChild
        AddHandler para.AfterChange, AddressOf AfterParameterChange

        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, index))
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        Dim para As DranoTo.KNParameter = CType(value, DranoTo.KNParameter)
        ' The handlers are detached on removal so a removed parameter no longer affects this
        ' collection.
        RemoveHandler para.RemoveMe, AddressOf RemoveChild
        RemoveHandler para.AfterChange, AddressOf AfterParameterChange

        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, index))
    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        ' Reached only through the IList indexer setter, because Item here is read-only.
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, index))
    End Sub

    ''' <summary>
    ''' Only read by Has and copied by Clone. It is never derived from the parameters themselves.
    ''' </summary>
    Private m_node As DranoTo.KNNode
    ''' <summary>
    ''' A public field, so callers set it directly after construction.
    ''' </summary>
    Public IsDefaultParamsList As Boolean
End Class

''' <summary>
''' collection of search expressions
''' </summary>
''' <remarks></remarks>
Public Class KNDocumentSearchCriteria
    Inherits CollectionBase
    Implements System.ComponentModel.IBindingList

    ''' <summary>
    ''' The projects in which documents are searched, if project is null, search whole server
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Project() As DranoTo.KNProject
        Get
            ' Nothing means the whole server is searched. Stub sends it as an empty
            ' knowledgeStoreID.
            Project = m_Project
        End Get
        Set(ByVal Value As DranoTo.KNProject)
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

    ''' <summary>
    ''' case sensitive when comparing values?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CaseSensitive() As Boolean
        Get
            CaseSensitive = m_caseSensitive
        End Get
        Set(ByVal Value As Boolean)
            m_caseSensitive = Value
        End Set
    End Property

    ''' <summary>
    ''' are subprojects searched too
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IncludeSubProjects() As Boolean
        Get
            IncludeSubProjects = m_IncludeSubprojects
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeSubprojects = Value
        End Set
    End Property

    Public ReadOnly Property Stub() As DranoTo.NorteVo.DocumentAttributeSearchCriteria
        Get
            ' Builds a new request object on every read, so later changes to options or
            ' expressions need another read of Stub.
            Dim ds As New DranoTo.NorteVo.DocumentAttributeSearchCriteria
            With ds
                .caseSensitive = m_caseSensitive
                .includeSubprojects = m_IncludeSubprojects
                .wholeWord = m_WholeWord

                If m_Project Is Nothing Then
                    .knowledgeStoreID = ""
                Else
                    .knowledgeStoreID = m_Project.ID
                End If

                ' The expressions are turned into grouped XML at the moment Stub is read.
                .expression = GetExpressionsXML()
            End With

            Return ds
        End Get
    End Property

    Public Overloads ReadOnly Property Item(ByVal index As Integer) As DranoTo.KNSearchExpression
        Get
            Try
                ' An out-of-range index makes List.Item throw, and the empty catch lets the
                ' property return Nothing.
                Return CType(List.Item(index), DranoTo.KNSearchExpression)
            Catch e As System.Exception

            End Try
        End Get
    End Property

    Friend Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub

    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        ' Appends a blank expression for a bound grid.
        Dim exp As New DranoTo.KNSearchExpression
        List.Add(exp)
        Return exp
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

    Friend Sub ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort

    End Sub

    Friend Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find

    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
        Get
            Return False
        End Get
    End Property

    Friend Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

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

    Protected Overrides Sub OnClearComplete()
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, 0))
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        ' Only clear, remove and set raise ListChanged here. Insertions raise none.
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, index))
    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, index))
    End Sub


    ''' <summary>
    ''' Groups expressions by the operator each one carries, starting from the second. The first
    ''' expression's OperatorString is ignored. Example: X0, X1 "and", X2 "and", X3 "or" gives
    ''' "&lt;expr&gt;&lt;or&gt;&lt;and&gt;X0X1X2&lt;/and&gt;X3&lt;/or&gt;&lt;/expr&gt;".
    ''' </summary>
    Private Function GetExpressionsXML() As String
        Dim i As Integer
        Dim strExpTemp As String = ""
        Dim strCriteriaXML As String = ""
        Dim cr_current As DranoTo.KNSearchExpression

        For i = 0 To List.Count - 1
            cr_current = CType(List(i), DranoTo.KNSearchExpression)
            Select Case i
                Case 0
                    strExpTemp = ""
                    strCriteriaXML = cr_current.XML
                Case 1
                    ' The second expression sets the operator of the first group.
                    strExpTemp = cr_current.OperatorString
                    strCriteriaXML = strCriteriaXML & cr_current.XML
                Case Else

                    ' While the operator repeats, the expression joins the open group.
                    If strExpTemp = cr_current.OperatorString Then
                        strCriteriaXML = strCriteriaXML & cr_current.XML
                    Else
                        ' When the operator changes, everything built so far is wrapped as one
                        ' group, and that group becomes the first child of the next operator's
                        ' group.
                        strCriteriaXML = "<" & strExpTemp & ">" & strCriteriaXML & _
                        "</" & strExpTemp & ">"
                        strExpTemp = cr_current.OperatorString
                        strCriteriaXML = strCriteriaXML & cr_current.XML
                    End If
            End Select
        Next

        ' Closes the last open group; an empty list skips this and yields "<expr></expr>", and a
        ' single expression is left without a group.
        If List.Count > 1 Then
            strCriteriaXML = "<" & strExpTemp & ">" & strCriteriaXML & "</" & strExpTemp & ">"
        End If

        ' The whole result is always wrapped in an expr element.
        GetExpressionsXML = "<" & "expr>" & strCriteriaXML & "</" & "expr>"
    End Function

    Public Function Search() As ArrayList
        Dim docList As ArrayList
        Dim ret As New ArrayList

        ' The client receives this whole object, including its options and expressions.
        docList = g_client().SearchDocumentAttribute(Me)

        Dim ks As DranoTo.KNDocument
        ' Each result is cast to KNDocument as the loop reads it, and the items are copied into a
        ' new list.
        For Each ks In docList
            ret.Add(ks)
        Next

        Return ret
    End Function
    ''' <summary>
    ''' Public here, unlike the Friend ListChanged in KNParameters.
    ''' </summary>
    Public Event ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Implements System.ComponentModel.IBindingList.ListChanged
    ' Private variables to store property values.
    Private m_Project As DranoTo.KNProject
    ''' <summary>
    ''' WholeWord, CaseSensitive and IncludeSubProjects all start False until set. Stub copies them
    ''' into each request.
    ''' </summary>
    Private m_WholeWord As Boolean
    Private m_caseSensitive As Boolean
    Private m_IncludeSubprojects As Boolean
End Class
