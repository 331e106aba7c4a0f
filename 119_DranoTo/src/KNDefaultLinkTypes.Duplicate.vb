' Keeps an in-memory list of default link types (from-node type, to-node type and link type ID)
' mirrored from the server reached through g_client, and exposes it to data binding. The
' constructor and Reload fill the list from the server. Add and Remove call the server first and
' change the local list only if that call returns without throwing. Lookups scan the list
' linearly, either by node-type pair or by the full triple. Each local insert, remove, set or
' clear goes through CollectionBase, whose completion hooks raise ListChanged so bound views
' refresh.
Imports System.ComponentModel

<CLSCompliant(True)>
Public Class KNDefaultLinkTypes
    Inherits CollectionBase
    Implements IBindingList

    Friend Event AfterChange(ByVal obj As KNDefaultLinkType)

    Sub New()
        Reload()
    End Sub
    Public Sub Reload()
        ' Clearing first raises a Reset notification. The server fetch on the next line is outside
        ' the Try, so if it throws, the exception escapes and the list stays empty.
        Me.List.Clear()
        Dim paras = g_client().GetDefaultLinkTypes
        Try
            If Not paras Is Nothing Then
                ' LBound and UBound walk the returned array whatever its lower bound. A Nothing
                ' result leaves the list empty, and a failure while adding is swallowed, keeping
                ' the items added so far.
                For i = LBound(paras) To UBound(paras)
                    Me.List.Add(paras(i))
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    Default Public ReadOnly Property Item(ByVal index As Integer) As KNDefaultLinkType
        Get
            ' An out-of-range index is swallowed and the getter falls through, so it returns
            ' Nothing rather than throwing.
            Try
                Return CType(List(index), KNDefaultLinkType)
            Catch ex As Exception

            End Try
        End Get
    End Property
    Default Public ReadOnly Property Item( _
        ByVal in_fromNodeType As String, ByVal in_toNodeType As String) As KNDefaultLinkType
        Get

            ' Returns the first item whose from and to node types match, ignoring the link type.
            ' When several link types exist for the same pair, only the earliest in list order is
            ' returned; with no match the result is Nothing.
            For Each para As KNDefaultLinkType In Me
                If para.fromNodeTypeId = in_fromNodeType And _
                    para.toNodeTypeId = in_toNodeType Then
                    Return para
                End If
            Next
        End Get
    End Property
    Default Public ReadOnly Property Item( _
        ByVal in_fromNodeType As String, _
        ByVal in_toNodeType As String, _
        ByVal in_linkTypeId As String) As KNDefaultLinkType
        Get
            ' Returns the first item matching all three IDs, or Nothing. EqualsTo relies on this
            ' exact lookup.
            For Each para As KNDefaultLinkType In Me
                If para.fromNodeTypeId = in_fromNodeType And _
                    para.toNodeTypeId = in_toNodeType And _
                    para.linkTypeId = in_linkTypeId Then
                    Return para
                End If
            Next

        End Get
    End Property
    Function Add(ByVal in_para As KNDefaultLinkType) As Integer
        Dim add_para(0) As KNDefaultLinkType
        add_para(0) = in_para
        ' The server is called first. If AddDefaultLinkTypes throws, nothing is added locally and
        ' -1 is returned. Otherwise the result is the new index from List.Add, e.g. 3 when three
        ' items were already present.
        Try

            g_client.AddDefaultLinkTypes(add_para)

            Return List.Add(in_para)
        Catch ex As Exception
            Return -1
        End Try

    End Function
    Function Add( _
    ByVal in_fromNodeType As String, ByVal in_toNodeType As String, ByVal in_linkTypeId As String) As Integer
        ' Builds the item from the three IDs and delegates to the single-item Add, so the same
        ' server-first rule and -1 failure result apply.
        Dim typ As New KNDefaultLinkType(in_fromNodeType, in_toNodeType, in_linkTypeId)

        Dim added_index As Integer = Add(typ)
        Return added_index
    End Function
    Overloads Sub Remove(ByVal para As KNDefaultLinkType)
        Try
            ' Wraps the single item in a one-element array so both overloads share one server call
            ' path.
            Dim paras(0) As KNDefaultLinkType
            paras(0) = para
            Remove(paras)
        Catch ex As Exception

        End Try
    End Sub
    Overloads Sub Remove(ByVal para() As KNDefaultLinkType)
        Try
            ' The server removal runs before any local change, so if it throws, no item is removed
            ' locally. Each local List.Remove raises ItemDeleted through OnRemoveComplete.
            g_client.RemoveDefaultLinkTypes(para)
            For Each el As KNDefaultLinkType In para
                List.Remove(el)
            Next

        Catch ex As Exception

        End Try
    End Sub
    Public Function EqualsTo(ByVal in_paras As KNDefaultLinkTypes) As Boolean
        ' Different counts mean unequal without any search, e.g. 3 items against 4 returns False
        ' at once.
        If Not Me.Count = in_paras.Count Then
            Return False
        End If

        For Each para As KNDefaultLinkType In Me
            ' Every item here must be found in the other collection by its exact triple; a single
            ' miss returns False.
            Dim in_para As KNDefaultLinkType = in_paras(para.fromNodeTypeId, _
            para.toNodeTypeId, _
            para.linkTypeId)
            If in_para Is Nothing Then
                Return False
            End If
            If Not para.fromNodeTypeId = in_para.fromNodeTypeId Or _
            Not para.toNodeTypeId = in_para.toNodeTypeId Or _
            Not para.linkTypeId = in_para.linkTypeId Then
                Return False
            End If

        Next
        Return True

    End Function
    ''' <summary>
    ''' The new collection starts with its own server reload, which is then replaced by the items
    ''' here. Cloning does not write to the server.
    ''' </summary>
    Public Function Clone() As KNDefaultLinkTypes
        Dim newParas As New KNDefaultLinkTypes
        newParas.List.Clear()
        For Each para As KNDefaultLinkType In Me
            newParas.List.Add(para)
        Next
        Return newParas
    End Function

#Region "InterfaceImplementation: IBindingList"

    Friend Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged

    Friend Sub AddIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.AddIndex
        ' no op
    End Sub

    ''' <summary>
    ''' New binding rows are added only locally, with no server call, unlike Add.
    ''' </summary>
    Friend Function AddNew() As Object Implements IBindingList.AddNew
        Dim paraItem As New KNDefaultLinkType()
        List.Add(paraItem)
        Return paraItem
    End Function

    Friend ReadOnly Property AllowEdit() As Boolean Implements IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllowNew() As Boolean Implements IBindingList.AllowNew
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tells bound controls they may not delete rows; deletion goes through Remove, which calls the
    ''' server.
    ''' </summary>
    Friend ReadOnly Property AllowRemove() As Boolean Implements IBindingList.AllowRemove
        Get
            Return False
        End Get
    End Property

    Friend Sub ApplySort(ByVal [property] As PropertyDescriptor, _
      ByVal direction As ListSortDirection) Implements IBindingList.ApplySort
        'no op
    End Sub

    Friend Function Find(ByVal [property] As PropertyDescriptor, _
      ByVal key As Object) As Integer Implements IBindingList.Find
        ' Nothing converts to 0 for an Integer, so Find reports index 0 whatever the key.
        ' SupportsSearching is False.
        Return Nothing
    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements IBindingList.IsSorted
        Get
            Return False
        End Get
    End Property
    Friend Sub RemoveIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
        ' no op
    End Sub

    Friend Sub RemoveSort() Implements IBindingList.RemoveSort
        'no op
    End Sub

    Friend ReadOnly Property SortDirection() As ListSortDirection Implements IBindingList.SortDirection
        Get
            Return Nothing
        End Get
    End Property

    Friend ReadOnly Property SortProperty() As PropertyDescriptor Implements IBindingList.SortProperty
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' True because the overrides at the end of the class raise ListChanged for every change made
    ''' through the CollectionBase list.
    ''' </summary>
    Friend ReadOnly Property SupportsChangeNotification() As Boolean Implements IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property SupportsSearching() As Boolean Implements IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property SupportsSorting() As Boolean Implements IBindingList.SupportsSorting
        Get
            Return False
        End Get
    End Property

#End Region
#Region "Call OnXXChanged Methods"

    Protected Overrides Sub OnClearComplete()
        ' Fired by List.Clear in Reload and Clone. Reset tells bound views to re-read the whole
        ' list, so the index argument carries no position.
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.Reset, 0))
    End Sub

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemAdded, index))
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemDeleted, index))
    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, _
      ByVal oldValue As Object, ByVal newValue As Object)
        RaiseEvent ListChanged(Me, _
          New ListChangedEventArgs(ListChangedType.ItemChanged, index))
    End Sub

#End Region
End Class
