' <summary> 
' Encapsulates an arraylist of KNParameter objects, using a
' collection of KNParameters you can refer to individual parameters
' by ID instead of by index, or you can look for parameters by
' name, etc.
' </summary> 
<CLSCompliant(True)> Public Class KNParameters
    Inherits CollectionBase
    Implements System.ComponentModel.IBindingList

    ''' <summary>
    ''' Lists start as ordinary editable lists; setting IsDefaultParamsList to True afterwards turns
    ''' off AllowNew and AllowRemove for bound controls.
    ''' </summary>
    Public Sub New()
        IsDefaultParamsList = False
    End Sub

#Region "Member Variables"
    Private m_node As KNNode
#End Region
#Region "Events"
    Friend Event AfterChange(ByVal in_para As KNParameter)
#End Region
#Region "Properties"
    ''' <summary>
    ''' Owning node: Has also consults its ConditionParameter, and Clone hands the same node to the
    ''' copy.
    ''' </summary>
    Public Property Node() As KNNode
        Get
            Return m_node
        End Get
        Set(ByVal Value As KNNode)
            m_node = Value
        End Set
    End Property
    ''' <summary>
    ''' Out-of-range indexes, including any index on an empty list, give Nothing rather than an
    ''' exception.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As KNParameter
        Get
            Try
                If index < 0 OrElse index >= List.Count Then
                    Return Nothing
                Else
                    Return CType(List(index), KNParameter)
                End If
            Catch e As Exception
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Linear search returning the first item with that ID, or Nothing when none matches; Add
    ''' relies on this to avoid storing an ID twice.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal in_ID As String) As KNParameter
        Get
            Dim para As KNParameter
            For Each para In Me
                If para.ID = in_ID Then Return para
            Next para
        End Get
    End Property
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Handler for each item's RemoveMe, wired in OnInsertComplete; it removes that exact instance.
    ''' </summary>
    Private Sub RemoveChild(ByVal Child As KNParameter)
        List.Remove(Child)
    End Sub
    ''' <summary>
    ''' CollectionBase's List.Remove throws when the instance is not in the list, which is what
    ''' sends a copied parameter into the ID-based fallback. If neither the instance nor its ID is
    ''' present, nothing is removed and no error escapes.
    ''' </summary>
    Public Sub Remove(ByVal para As KNParameter)
        Try
            List.Remove(para)
        Catch e As Exception
            ' When binding is used in VB.NET a new instance of the parameter is create and
            ' passed to this function. In this case we should identify the parameter based on id. 
            ' However this function should ALSO work when a reference to the para is passed. So 
            ' try to remove by reference first then based on id.
            Dim found As KNParameter
            found = Me.Item(para.ID)
            If Not found Is Nothing Then
                List.Remove(found)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' True when an item has the ID, or when the node's ConditionParameter has it even though that
    ''' parameter is not in this list, so ExcludeParameters also drops the condition parameter.
    ''' </summary>
    Public Function Has(ByVal in_ID As String) As Boolean
        Has = Not (Me.Item(in_ID) Is Nothing)
        If Not Has AndAlso m_node IsNot Nothing AndAlso m_node.ConditionParameter IsNot Nothing Then
            Has = (m_node.ConditionParameter.ID = in_ID)
        End If
    End Function
    ''' <summary>
    ''' The direction match is case-insensitive, so "in", "In" and "IN" all count.
    ''' </summary>
    Public Function HasInParameters() As Boolean
        Dim para As KNParameter
        For Each para In Me
            If UCase(para.Direction) = "IN" Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Same case-insensitive test, for "OUT".
    ''' </summary>
    Public Function HasOutParameters() As Boolean
        Dim para As KNParameter
        For Each para In Me
            If para.Direction.ToUpper = "OUT" Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the first item whose Name equals in_name, or Nothing when none does.
    ''' </summary>
    Public Function GetByName(ByVal in_name As String) As KNParameter
        Dim para As KNParameter
        For Each para In Me
            If para.Name = in_name Then Return para
        Next
    End Function
    ''' <summary>
    ''' Builds a new list of the items whose name does not occur in in_subCollection; items go
    ''' through Add, so the result holds clones rather than the originals.
    ''' </summary>
    Public Function ExcludeParametersByName(ByVal in_subCollection As KNParameters) As KNParameters
        Dim rtn As New KNParameters
        Dim para As KNParameter
        For Each para In Me
            Dim subpara As KNParameter = in_subCollection.GetByName(para.Name)
            If subpara Is Nothing Then
                rtn.Add(para)
            End If
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' Same as ExcludeParametersByName but matching by ID through Has, which also counts the
    ''' sub-collection's node condition parameter.
    ''' </summary>
    Public Function ExcludeParameters(ByVal in_subCollection As KNParameters) As KNParameters
        Dim rtn As New KNParameters
        Dim para As KNParameter
        For Each para In Me
            If Not in_subCollection.Has(para.ID) Then
                rtn.Add(para)
            End If
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' Order does not matter: every ID here must exist in in_paras with equal Name, Value and Unit,
    ''' and Direction, Reference and the other fields are ignored.
    ''' </summary>
    Public Function EqualsTo(ByVal in_paras As KNParameters) As Boolean
        If Me.Count <> in_paras.Count Then
            Return False
        End If
        Dim para As KNParameter
        For Each para In Me
            Dim p2 As KNParameter = in_paras(para.ID)
            If p2 Is Nothing Then Return False
            If para.Name <> p2.Name Or _
                para.Value <> p2.Value Or _
                para.Unit <> p2.Unit Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' The result holds clones, because Add copies every item it does not already hold; items
    ''' sharing an ID collapse into the first one, and the node is shared rather than copied.
    ''' </summary>
    Public Function Clone() As KNParameters
        Dim rtn As New KNParameters
        Dim para As KNParameter
        For Each para In Me
            rtn.Add(para)
        Next
        rtn.Node = m_node
        Return rtn
    End Function
    ''' <summary>
    ''' An item with ID "KNDB0" is first registered through g_client.AddParameter and a clone takes
    ''' the returned ID; an item whose ID is already present is not added again and its index is
    ''' returned; otherwise a clone is appended. The stored object is a copy, so later edits to
    ''' in_para do not change it, though in_para's AfterChange is still forwarded.
    ''' </summary>
    Public Function Add(ByVal in_para As KNParameter) As Integer
        Dim paraInList As KNParameter

        ' Add the parameter to the server. A temporary parameter can be 
        ' specified to ask the server to update the parameter. The name
        ' of the temporary parameter (in_para) is the name that the server
        ' uses.
        If in_para.ID = "KNDB0" Then
            Dim newInList As KNParameter = g_client.AddParameter(in_para)
            paraInList = in_para.Clone
            paraInList.ID = newInList.ID
        Else
            paraInList = Me.Item(in_para.ID)
            If paraInList Is Nothing Then
                paraInList = in_para.Clone
            Else
                Return List.IndexOf(paraInList)
            End If
        End If
        AddHandler in_para.AfterChange, AddressOf AfterParameterChange
        paraInList.Parameters = Me
        Return List.Add(paraInList)
    End Function
    ''' <summary>
    ''' Unlike Add, stores the given instance itself, with no cloning, no g_client call and no check
    ''' for an existing ID.
    ''' </summary>
    Public Function AddReference(ByVal in_para As KNParameter) As Integer
        ' if para refernce is allowed, we need to make the node not
        ' to resolve references when adding parameters
        in_para.Parameters = Me
        Return List.Add(in_para)
    End Function
    ''' <summary>
    ''' Relays an item's AfterChange as this list's own AfterChange.
    ''' </summary>
    Private Sub AfterParameterChange(ByVal in_para As KNParameter)
        RaiseEvent AfterChange(in_para)
    End Sub
    ' Associates the new parameter with the node. 
    Public Sub AssignParameter(ByVal in_paraID As String, ByVal in_newPara As KNParameter)
        ' in_paraID must already be in the list or nothing happens. The new parameter is added
        ' through Add, so a "KNDB0" one is registered first, and the existing parameter then
        ' becomes a reference to it, which also empties its unit.
        Dim existingPara As KNParameter = Me.Item(in_paraID)
        ' No parameter with id = in_paraID Exists. So don't change anything.
        If existingPara Is Nothing Then Return

        ' Add the parameter in the specified ID with the new parameter's attributes.
        Dim newIndex As Integer = Add(in_newPara)
        existingPara.ReferenceID = Me.Item(newIndex).ID
        existingPara.Unit = ""
    End Sub

    ''' <summary>
    ''' Works on the first item only. An empty list gets in_newPara added as that item; otherwise an
    ''' unchanged Value and Unit returns False at once. With a non-empty Reference the user is asked
    ''' through KNMsgBox: Yes overwrites ID, Value, Name and Unit and marks it Out, anything else
    ''' returns False. A freshly added item carries in_newPara's Reference, so it can reach the
    ''' prompt too.
    ''' </summary>
    Public Function UpdateCADParameter(ByVal in_newPara As KNParameter) As Boolean
        UpdateCADParameter = True
        Dim para As KNParameter = Me.Item(0)
        If para Is Nothing Then
            Dim index As Integer = Add(in_newPara)
            para = Me.Item(index)
        Else
            If in_newPara.Value = para.Value And _
                in_newPara.Unit = para.Unit Then
                Return False
            End If
        End If

        If para IsNot Nothing Then
            If para.Reference <> "" Then

                Select Case KNMsgBox("OverwriteCAD", MsgBoxStyle.YesNo, para.Value, para.Unit, in_newPara.Value, in_newPara.Unit)
                    Case MsgBoxResult.Yes
                        para.ID = in_newPara.ID
                        para.Value = in_newPara.Value
                        para.Name = in_newPara.Name
                        para.Unit = in_newPara.Unit
                        para.Direction = "Out"
                    Case Else
                        UpdateCADParameter = False
                End Select
            Else
                para.Reference = in_newPara.Reference
                para.Direction = "Out"
            End If
        End If
    End Function


    ''' <summary>
    ''' A reference in in_newPara is stored in in_para as the referred parameter's Name, not as a
    ''' KN_PARA_ID link. When in_para has a registered ID and its name changes,
    ''' g_client.UpdateParameter is called before Value, Direction and Reference are copied, and the
    ''' unit is left alone. Otherwise Unit is copied while in_para still holds its old Value, so a
    ''' unit is dropped if in_para was a reference.
    ''' </summary>
    Public Sub Update(ByVal in_para As KNParameter, ByVal in_newPara As KNParameter)
        Dim Value As String
        If in_newPara.ReferenceID <> "" Then
            Value = Me.Item(in_newPara.ReferenceID).Name
        Else
            Value = in_newPara.Value
        End If
        If in_para.ID <> "KNDB0" And in_para.Name <> in_newPara.Name Then
            in_para.Name = in_newPara.Name
            g_client.UpdateParameter(in_para)
        Else
            in_para.Name = in_newPara.Name
            in_para.Unit = in_newPara.Unit
        End If
        in_para.Value = Value
        in_para.Direction = in_newPara.Direction
        in_para.Reference = in_newPara.Reference
    End Sub

    ''' <summary>
    ''' Names in list order joined by commas with no spaces: items A, B, C give "A,B,C", and an
    ''' empty list gives "".
    ''' </summary>
    Public Function AllNames() As String
        Dim paras As String = ""
        Dim count As Integer = 0
        Dim p As KNParameter
        For Each p In Me
            If count = 0 Then
                paras = p.Name
            Else
                paras = paras & "," & p.Name
            End If
            count += 1
        Next
        Return paras
    End Function
    ''' <summary>
    ''' The check ignores case: with names "Width", "Length", "WIDTH" the sorted copy puts the two
    ''' widths side by side and one of them is returned. An empty or single-item list returns "".
    ''' </summary>
    Public Function FindDuplicateName() As String
        ' Sort all parameter names and if a duplicate exists then it should be right next
        ' to each other. Simply sort and run through the list once.
        Dim names(Me.Count - 1) As String
        Dim i As Integer = 0
        Dim p As KNParameter
        For Each p In Me
            names(i) = p.Name
            i += 1
        Next
        Array.Sort(names)
        For i = 0 To Me.Count - 2
            If names(i).ToUpper() = names(i + 1).ToUpper() Then Return names(i)
        Next
        Return ""
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised from the On...Complete overrides below for every insertion, removal, replacement and
    ''' clear.
    ''' </summary>
    Friend Event ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Implements System.ComponentModel.IBindingList.ListChanged
#End Region

#Region "IBindingList Overloads"

    ' Is binding is used for default params list ?
    Friend IsDefaultParamsList As Boolean

    Friend Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex
    End Sub

    ''' <summary>
    ''' Goes straight to List.Add, bypassing Add, so the new item keeps ID "KNDB0" and is neither
    ''' registered nor cloned. OnInsertComplete still wires its handlers, so cancelling its first
    ''' edit removes it again through RemoveMe.
    ''' </summary>
    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        ' This is called when user triggers AddNew with mouse (VB 6.0) or pressing [New] (VS.NET)
        ' button of bound UI. This adds in the new editable item to this list. Begin edit will be
        ' called after this method to begin editing
        Dim para As New KNParameter
        para.Parameters = Me
        List.Add(para)
        Return para
    End Function

    Friend ReadOnly Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' AllowNew and AllowRemove both follow IsDefaultParamsList, so bound controls can only edit a
    ''' list of default parameters.
    ''' </summary>
    Friend ReadOnly Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
        Get
            Return Not IsDefaultParamsList
        End Get
    End Property

    Friend ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
        Get
            Return Not IsDefaultParamsList
        End Get
    End Property

    ''' <summary>
    ''' SupportsSorting, SupportsSearching and IsSorted all report False, so the sorting, searching
    ''' and index members carry no logic.
    ''' </summary>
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

    ''' <summary>
    ''' True because every insertion, removal, replacement and clear is raised as ListChanged by the
    ''' overrides below.
    ''' </summary>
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
#End Region

    ''' <summary>
    ''' Clear reports a Reset, so bound views reload the whole list.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.Reset, 0))
    End Sub

    ''' <summary>
    ''' Runs for every insertion path (Add, AddReference, AddNew), so each stored item is wired to
    ''' RemoveChild and AfterParameterChange before ItemAdded is raised.
    ''' </summary>
    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        AddHandler DirectCast(value, KNParameter).RemoveMe, AddressOf RemoveChild
        AddHandler DirectCast(value, KNParameter).AfterChange, AddressOf AfterParameterChange
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, index))
    End Sub

    ''' <summary>
    ''' Unhooks the same two handlers, so a removed item no longer removes itself from or reports
    ''' changes to this list.
    ''' </summary>
    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RemoveHandler DirectCast(value, KNParameter).RemoveMe, AddressOf RemoveChild
        RemoveHandler DirectCast(value, KNParameter).AfterChange, AddressOf AfterParameterChange
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemDeleted, index))
    End Sub

    ''' <summary>
    ''' Replacing an item by index reports ItemChanged at that index.
    ''' </summary>
    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemChanged, index))
    End Sub
End Class
