' Keeps a local, bindable list of default link types in step with g_client. Each entry is keyed by
' a from-node type, a to-node type and a link type ID. Reload replaces the list with what g_client
' returns. Add and Remove send the change to g_client first and change the local list only when
' that call does not throw. The CollectionBase completion hooks turn every local change into a
' ListChanged notification for data binding, and the keyed Item overloads serve lookups and the
' order-independent comparison in EqualsTo.
Imports System.ComponentModel

<CLSCompliant(True)> _
Public Class KNDefaultLinkTypes
    Inherits CollectionBase
    Implements IBindingList

    Friend Event AfterChange()

    Public Sub New()
        Reload()
    End Sub

    ''' <summary>
    ''' The list is cleared before the fetch, so an exception from GetDefaultLinkTypes leaves it
    ''' empty and propagates to the caller. An exception inside the copy loop is swallowed, and the
    ''' entries added so far stay. A Nothing result leaves the list empty. Clearing raises Reset,
    ''' and each added entry raises ItemAdded.
    ''' </summary>
    Public Sub Reload()
        Dim tmpArray() As KNDefaultLinkType
        Dim i As Integer
        MyBase.List.Clear()

        tmpArray = g_client.GetDefaultLinkTypes
        Try
            If tmpArray IsNot Nothing Then
                For i = LBound(tmpArray) To UBound(tmpArray)
                    MyBase.List.Add(tmpArray(i))
                Next
            End If
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the index is out of range.
    ''' </summary>
    Public Shadows Default ReadOnly Property Item(ByVal index As Integer) As KNDefaultLinkType
        Get
            Try
                Return CType(MyBase.List.Item(index), KNDefaultLinkType)
            Catch e As Exception
                'index is out of range, do nothing
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the first entry, in list order, with both node type IDs, or
    ''' Nothing. When several link types join the same pair, only the first is reachable through
    ''' this overload.
    ''' </summary>
    Public Shadows Default ReadOnly Property Item(ByVal in_fromNodeType As String, ByVal in_toNodeType As String) As KNDefaultLinkType
        Get
            Dim l_linkType As KNDefaultLinkType
            For Each l_linkType In Me
                If l_linkType.fromNodeTypeId = in_fromNodeType And l_linkType.toNodeTypeId = in_toNodeType Then
                    Return l_linkType
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same search with the link type ID also matched; EqualsTo relies on it.
    ''' </summary>
    Public Shadows Default ReadOnly Property Item(ByVal in_fromNodeType As String, ByVal in_toNodeType As String, ByVal in_linkTypeId As String) As KNDefaultLinkType
        Get
            Dim l_linkType As KNDefaultLinkType
            For Each l_linkType In Me
                If l_linkType.fromNodeTypeId = in_fromNodeType And l_linkType.toNodeTypeId = in_toNodeType And l_linkType.linkTypeId = in_linkTypeId Then
                    Return l_linkType
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Sends a one-element array to g_client.AddDefaultLinkTypes. If that throws, -1 is returned
    ''' and the local list is unchanged; otherwise the index from the local add is returned.
    ''' </summary>
    Public Overloads Function Add(ByVal in_para As KNDefaultLinkType) As Integer
        Dim l_arr(0) As KNDefaultLinkType
        l_arr(0) = in_para
        Try
            g_client.AddDefaultLinkTypes(l_arr)
            Return MyBase.List.Add(in_para)
        Catch e As Exception
            Return -1
        End Try
    End Function

    Public Overloads Function Add(ByVal in_fromNodeType As String, ByVal in_toNodeType As String, ByVal in_linkTypeId As String) As Integer
        Return Add(New KNDefaultLinkType(in_fromNodeType, in_toNodeType, in_linkTypeId))
    End Function

    ''' <summary>
    ''' Wraps the entry in a one-element array for the array overload; exceptions are swallowed, so
    ''' a failure leaves no trace for the caller.
    ''' </summary>
    Public Overloads Sub Remove(ByVal para As KNDefaultLinkType)
        Try
            Dim l_arr(0) As KNDefaultLinkType
            l_arr(0) = para
            Me.Remove(l_arr)
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' g_client removes the entries first; if it throws, nothing is removed locally. Each local
    ''' removal raises ItemDeleted, and an exception part way through leaves the earlier removals in
    ''' place.
    ''' </summary>
    Public Overloads Sub Remove(ByVal para() As KNDefaultLinkType)
        Dim l_para As KNDefaultLinkType
        Try
            g_client.RemoveDefaultLinkTypes(para)
            For Each l_para In para
                MyBase.List.Remove(l_para)
            Next
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the counts match and each entry of this list is found in in_paras by its
    ''' three IDs, so order does not matter. Example: lists of 2 and 3 entries return False at once,
    ''' while two lists holding the same two entries in reverse order return True.
    ''' </summary>
    Public Function EqualsTo(ByVal in_paras As KNDefaultLinkTypes) As Boolean
        If Me.Count <> in_paras.Count Then
            Return False
        Else
            Dim l_para As KNDefaultLinkType
            For Each l_para In Me
                Dim l_cpara As KNDefaultLinkType
                l_cpara = in_paras(l_para.fromNodeTypeId, l_para.toNodeTypeId, l_para.linkTypeId)
                If l_cpara Is Nothing Then
                    Return False
                End If

                If l_para.fromNodeTypeId <> l_cpara.fromNodeTypeId Or _
                   l_para.toNodeTypeId <> l_cpara.toNodeTypeId Or l_para.linkTypeId <> l_cpara.linkTypeId Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' The new collection's constructor still runs Reload, but that content is then cleared and
    ''' replaced locally by this list's entries, with no g_client.AddDefaultLinkTypes call.
    ''' </summary>
    Public Function Clone() As KNDefaultLinkTypes
        Clone = New KNDefaultLinkTypes
        Clone.Clear()
        Dim l_para As KNDefaultLinkType
        For Each l_para In Me
            Clone.List.Add(l_para)
        Next
    End Function

#Region "IBindingList"

    Friend Event ListChanged As System.ComponentModel.ListChangedEventHandler Implements System.ComponentModel.IBindingList.ListChanged

    Friend Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub

    ''' <summary>
    ''' Unlike Add, this puts the new default-constructed entry only into the local list, with no
    ''' g_client call.
    ''' </summary>
    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Dim obj As New KNDefaultLinkType()

        MyBase.List.Add(obj)
        Return obj
        ' don't raise any event, will be handled by OnInsertComplete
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

    ''' <summary>
    ''' Binding clients may not delete rows; removal goes through the Remove overloads, which also
    ''' call g_client.
    ''' </summary>
    Friend ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
        Get
            Return False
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

    ''' <summary>
    ''' A getter with no Return yields the type's default value: Ascending here, and Nothing for
    ''' SortProperty.
    ''' </summary>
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

#End Region

#Region "CollectionBase Custom Events"

    ''' <summary>
    ''' Each CollectionBase completion hook raises the matching ListChanged type, so bound controls
    ''' follow every local change, including those made by Reload and Clone.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.Reset, 0))
    End Sub

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.ItemAdded, index))
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.ItemDeleted, index))

    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, _
             ByVal oldValue As Object, ByVal newValue As Object)
        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.ItemChanged, index))
    End Sub

#End Region

End Class
