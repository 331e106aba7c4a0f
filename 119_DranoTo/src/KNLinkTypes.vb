''' <summary>
''' Keeps a local list of link types that is loaded from g_client on construction and on Reload, and
''' keeps it in step with server calls. Add, Update and RemoveLinkType call g_client first, then
''' change the list according to what the server returns. Lookups by index, name or ID scan the list
''' and take the first match. GetDefaultLinkType maps a pair of node types through g_system's
''' defaults to a listed entry. Attribute and usage queries go straight to g_client and are not
''' stored.
''' </summary>
Public Class KNLinkTypes
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As KNLinkType
        Get
            Return DirectCast(Me.List(index), KNLinkType)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal in_name As String) As KNLinkType
        Get
            For Each linktype As KNLinkType In Me
                If linktype.Name = in_name Then Return linktype
            Next
            ' On a miss, a new fallback object is built each time and is never added to the list,
            ' so changes made to it do not last.
            Dim undefinedLinkType As New KNLinkType()
            undefinedLinkType.AffectAsDirection = True
            undefinedLinkType.CriticalPath = False
            undefinedLinkType.ID = "KNDB0"
            undefinedLinkType.Name = GetLocalizedString("strUndefined")
            undefinedLinkType.TransferParameter = True
            Return undefinedLinkType
        End Get
    End Property

    Public Function GetLinkTypesForNodeType(in_fromType As KNNodeType, in_toType As KNNodeType) As ArrayList
        ' Returns a new ArrayList holding every listed link type in list order, so callers can
        ' change it without touching this collection.
        Dim result As New ArrayList()
        For Each linkType As KNLinkType In Me.List
            result.Add(linkType)
        Next
        Return result
    End Function

    Public Function Add(ByVal in_linkType As KNLinkType, Optional local As Boolean = False) As KNLinkType
        Dim ct As KNLinkType
        ' When local is True the server is skipped and the caller's object is listed as is;
        ' otherwise the server's returned copy is listed.
        If Not local Then
            ct = g_client.AddLinkType(in_linkType)
        Else
            ct = in_linkType
        End If
        ' If the server returns Nothing, the list is left unchanged and Nothing goes back to the
        ' caller.
        If Not ct Is Nothing Then
            Me.List.Add(ct)
        End If
        Return ct
    End Function

    Public Function Update(ByVal in_linkType As KNLinkType) As KNLinkType
        Dim ct As KNLinkType
        ct = g_client.UpdateLinkType(in_linkType)
        ' The entry with the same ID is replaced and added at the end, so list order changes
        ' after every update.
        Dim oldLinkType As KNLinkType = GetLinkTypeByID(in_linkType.ID)
        If oldLinkType IsNot Nothing Then Me.List.Remove(oldLinkType)
        Me.List.Add(ct)
        Return ct
    End Function

    Private Sub RemoveLinkTypeFromList(ByVal in_name As String)
        ' Only the first entry with a matching name is removed; leaving the loop right away also
        ' avoids going on with an enumerator after its list has changed.
        For Each lt As KNLinkType In Me.List
            If (lt.Name = in_name) Then
                Me.List.Remove(lt)
                Exit Sub
            End If
        Next
    End Sub

    Public Function GetDefaultLinkType(ByVal in_fromNodeType As String, ByVal in_toNodeType As String) As KNLinkType
        ' Two steps: the defaults give a link type ID for the node-type pair, then that ID is
        ' looked up here; a missing default, pair or ID all return Nothing.
        Dim defaultLinkTypes As KNDefaultLinkTypes = g_system.GetDefaultLinkTypes
        If defaultLinkTypes IsNot Nothing Then
            Dim defaultLinkType As KNDefaultLinkType = defaultLinkTypes.Item(in_fromNodeType, in_toNodeType)
            If defaultLinkType IsNot Nothing Then
                Return GetLinkTypeByID(defaultLinkType.linkTypeId)
            End If
        End If
        Return Nothing
    End Function

    Public Function GetLinkTypeByID(ByVal in_ID As String) As KNLinkType
        ' Linear scan; when IDs repeat, the earliest entry wins.
        For Each lt As KNLinkType In Me.List
            If lt.ID = in_ID Then Return lt
        Next
        Return Nothing
    End Function

    Public Function GetLinkTypeByName(ByVal in_Name As String) As KNLinkType
        For Each lt As KNLinkType In Me.List
            If lt.Name = in_Name Then Return lt
        Next
        Return Nothing
    End Function

    Public Function RemoveLinkType(ByVal in_linkType As KNLinkType) As Boolean
        Dim success As Boolean
        success = g_client.RemoveLinkType(in_linkType)
        ' The list changes only when the server reports success, and the entry is found by name
        ' rather than ID.
        If success Then
            RemoveLinkTypeFromList(in_linkType.Name)
        End If
        Return success
    End Function

    Public Function IsUsed(in_linkTypeId As String) As Boolean
        Return g_client.IsLinkTypeUsed(in_linkTypeId)
    End Function

    Public Sub Reload()
        ' The list is cleared before fetching, so if GetLinkTypes throws it stays empty and the
        ' exception reaches the caller.
        Me.List.Clear()
        Dim lts As KNLinkType()
        lts = g_client.GetLinkTypes()
        Try
            If Not lts Is Nothing Then
                ' Covers the whole array; for an empty array UBound is -1 and nothing is added.
                For scpp_temp As Integer = LBound(lts) To UBound(lts)
                    Me.List.Add(lts(scpp_temp))
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()
        ' Building a collection fetches from the server right away.
        Me.Reload()
    End Sub

    ''' <summary>
    ''' These attribute calls pass straight through to g_client and keep no local state.
    ''' </summary>
    Public Function GetLinkTypeAttributes(ByVal in_linkTypeId As String) As KNLinkTypeAttribute()
        Dim lta As KNLinkTypeAttribute()
        lta = g_client.GetLinkTypeAttributes(in_linkTypeId)
        Return lta
    End Function

    Public Function UpdateLinkTypeAttributes(ByVal in_linkTypeAttributes As KNLinkTypeAttribute()) As KNLinkTypeAttribute()
        Dim result As KNLinkTypeAttribute()
        result = g_client.UpdateLinkTypeAttributes(in_linkTypeAttributes)
        Return result
    End Function

    Public Sub RemoveLinkTypeAttributes(ByVal in_linkTypeAttributes As KNLinkTypeAttribute())
        g_client.RemoveLinkTypeAttributes(in_linkTypeAttributes)
    End Sub
End Class
