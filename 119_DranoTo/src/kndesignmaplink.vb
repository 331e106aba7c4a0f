' Keeps the links of one design map, plus a small filter made of map IDs and a depth, and reads
' and writes both as XML. Links sit in a Hashtable whose key is the XOR of the two node IDs' hash
' codes, and each key holds a list of links, so a link and its reverse share a bucket and lookups
' compare both IDs exactly. Add checks a link, creates missing end nodes, refuses cycles, may run
' parameter-transfer dialogs, then stores the link and registers it in the from node's OutLinks
' and the to node's InLinks; the public Remove undoes those registrations. Adding with the
' dialogue on outside test mode, and removing a typed link, run link actions and record a
' KNLinkLog. DesignMap must be set before Add, Remove or UpdateLink is called, because they read
' its nodes and flags.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Linq

''' <summary>
''' Holds a list of map IDs and a depth, saved as a "filter" element with "mapID" children followed
''' by one "depth" child.
''' </summary>
<System.CLSCompliant(True)> Public Class KNDesignMapFilter
    ''' <summary>Filter directions as KNCustomziedFilter.SetDirection takes them (2: closure, to and from the root).</summary>
    Public Enum enumFDirection
        TO_AND_FROM_ROOT2 = 2
    End Enum
    ''' <summary>
    ''' Elements are strings; AddMapID keeps them unique, but Load appends what it reads without
    ''' checking for duplicates.
    ''' </summary>
    Private m_mapIDs As ArrayList
    ''' <summary>
    ''' Starts at 0 and stays at its old value when Load finds no readable depth.
    ''' </summary>
    Public Depth As Integer

    Public Property Maps() As ArrayList
        Get
            Return m_mapIDs
        End Get
        Set(ByVal Value As ArrayList)
            m_mapIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' Appends the ID only when no existing entry equals it. Under Option Strict Off, the Object
    ''' element is compared with the string by late binding.
    ''' </summary>
    Public Sub AddMapID(ByVal in_id As String)
        Dim i As Integer
        For i = 0 To m_mapIDs.Count - 1
            ' A match jumps past the Add, so a duplicate is ignored.
            If m_mapIDs(i) = in_id Then GoTo AddEnd
        Next
        m_mapIDs.Add(in_id)
AddEnd:
    End Sub

    ''' <summary>
    ''' Only the first matching entry is removed, and the method returns at once so the loop never
    ''' continues over the shortened list.
    ''' </summary>
    Public Sub RemoveMapID(ByVal in_id As String)
        Dim i As Integer
        For i = 0 To m_mapIDs.Count - 1
            If m_mapIDs(i) = in_id Then
                m_mapIDs.RemoveAt(i)
                Return
            End If
        Next
        m_mapIDs.Add(in_id)
    End Sub

    Public Sub New()
        Depth = 0
        m_mapIDs = New ArrayList
    End Sub

    ''' <summary>
    ''' Does nothing unless the reader sits on a "filter" element. An empty element is skipped
    ''' whole, so the IDs and Depth keep their current values.
    ''' </summary>
    Friend Sub Load(ByVal reader As Xml.XmlReader)
        If "filter" = reader.Name Then
            If reader.IsEmptyElement Then
                reader.Skip()
            Else
                reader.ReadStartElement("filter")
                Try
                    ' Reads consecutive "mapID" elements. Any exception ends the loop silently and
                    ' keeps the IDs read so far.
                    Do While Not reader.EOF() And "mapID" = reader.Name
                        reader.ReadStartElement("mapID")
                        m_mapIDs.Add(reader.ReadString)
                        reader.ReadEndElement()
                    Loop
                Catch ex As Exception
                End Try
                ' The depth element is optional. A missing element or a non-integer value is
                ' swallowed, and Depth is left unchanged.
                Try
                    reader.ReadStartElement("depth")
                    Depth = Integer.Parse(reader.ReadString())
                    reader.ReadEndElement()
                Catch ex As Exception
                End Try
                reader.ReadEndElement()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes every ID and then the depth, so the output reads back through Load in the same order.
    ''' </summary>
    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement("filter")
        For Each s As String In m_mapIDs
            writer.WriteStartElement("mapID")
            writer.WriteString(s)
            writer.WriteEndElement()
        Next
        writer.WriteStartElement("depth")
        ' The integer is converted to text implicitly because Option Strict is off; for example, a
        ' Depth of 3 is written as "3".
        writer.WriteString(Depth)
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub
End Class

''' <summary>
''' Link collection of a design map. It is enumerated through a snapshot list, so callers may change
''' the collection while looping over it.
''' </summary>
<System.CLSCompliant(True)> Public Class KNDesignMapLinks
    Implements IEnumerable
    ''' <summary>
    ''' Maps an Integer key from ItemHasCode to an ArrayList of KNLink that share that key. Empty
    ''' lists are dropped, so every stored list has at least one link.
    ''' </summary>
    Private m_items As Hashtable
    Private m_designMap As KNDesignMap

    Public Sub New()
        m_items = New Hashtable
    End Sub

    Public Property DesignMap() As KNDesignMap
        Get
            Return m_designMap
        End Get
        Set(ByVal Value As KNDesignMap)
            m_designMap = Value
        End Set
    End Property

    ''' <summary>
    ''' XOR is symmetric, so ("A","B") and ("B","A") give the same key, and equal IDs always give 0.
    ''' Unrelated pairs can collide as well, which is why each key holds a list.
    ''' </summary>
    Private Function ItemHasCode(ByVal in_fromID As String, ByVal in_toID As String) As Integer
        Dim hasCode As Integer
        hasCode = in_fromID.GetHashCode() Xor in_toID.GetHashCode()
        Return hasCode
    End Function

    ReadOnly Property Count() As Integer
        Get
            Return m_items.Count()
        End Get
    End Property

    Public Sub Clear()
        m_items.Clear()
    End Sub

    ''' <summary>
    ''' Enumerates a fresh copy from ToArray, not the live table.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return ToArray().GetEnumerator()
    End Function

    ''' <summary>
    ''' Returns the link stored for exactly this direction, or Nothing. A reverse link in the same
    ''' bucket does not match because both IDs are compared in order.
    ''' </summary>
    Default ReadOnly Property Item(ByVal in_fromID As String, ByVal in_toID As String) As KNLink
        Get
            Dim key As Integer
            Dim values As ArrayList
            key = ItemHasCode(in_fromID, in_toID)
            values = CType(m_items(key), ArrayList)
            If values Is Nothing Then Return Nothing
            For Each link As KNLink In values
                If link.FromNodeID = in_fromID And link.ToNodeID = in_toID Then
                    Return link
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Removes the first link matching this direction from its bucket, and drops the bucket once it
    ''' is empty. Returns False when nothing matched.
    ''' </summary>
    Private Function Remove(ByVal in_fromID As String, ByVal in_toID As String, ByVal updateProject As Boolean) As Boolean
        Dim key As Integer
        Dim values As ArrayList
        key = ItemHasCode(in_fromID, in_toID)
        values = CType(m_items(key), ArrayList)
        If values Is Nothing Then Return False
        For Each link As KNLink In values
            If link.FromNodeID = in_fromID And link.ToNodeID = in_toID Then
                ' Removing inside For Each is followed at once by Return, so the enumeration never
                ' advances over the changed list.
                values.Remove(link)
                If 0 >= values.Count Then
                    m_items.Remove(key)
                End If
                ' On a dashboard map, the project's copy is removed too, but only when the caller
                ' asks for it. Reads m_designMap, so DesignMap must be set.
                If m_designMap.IsDashBoard Then
                    If (updateProject) Then
                        m_designMap.Project.RemoveLink(link)
                    End If
                End If
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Stores the link with no duplicate, cycle or node checks, creating the bucket on first use.
    ''' Callers perform any checks they need first.
    ''' </summary>
    Private Sub AddImpl(ByVal link As KNLink)
        Dim key As Integer
        Dim values As ArrayList
        key = ItemHasCode(link.FromNodeID, link.ToNodeID)
        values = CType(m_items(key), ArrayList)
        If values Is Nothing Then
            values = New ArrayList
            m_items(key) = values
        End If
        values.Add(link)
    End Sub

    ''' <summary>
    ''' Flattens all buckets into a new list. The order follows the Hashtable and is not insertion
    ''' order.
    ''' </summary>
    Public Function ToArray() As ArrayList
        Dim result As ArrayList
        result = New Arraylist
        For Each values As ArrayList In m_items.Values
            For Each link As KNLink In values
                result.Add(link)
            Next
        Next
        Return result
    End Function

    Friend Sub CreateTestLink()
    End Sub

    ''' <summary>
    ''' Changes a link's type by removing it and adding it again under the new type. If the add
    ''' fails, the link goes back with its old type. Returns the re-added link, or Nothing when the
    ''' new type could not be applied.
    ''' </summary>
    Public Function UpdateLink(ByVal in_link As KNLink, ByVal in_linkType As KNLinkType) As KNLink
        Dim newLink As KNLink
        newLink = Nothing
        If in_link Is Nothing Then Return newLink
        Dim oldLinkType As KNLinkType = Nothing
        Try
            If in_link.LinkType Is Nothing Then
                ' With no old type there are no transferred parameters to keep or drop.
                Remove(in_link, False)
            ElseIf in_linkType IsNot Nothing Then
                ' The second argument is keep-parameters. Transferred parameters are removed only
                ' when the old type transfers and the new type does not; for example, old True and
                ' new False give Not True Or False, which is False.
                Remove(in_link, Not in_link.LinkType.TransferParameter Or in_linkType.TransferParameter)
            Else
                Remove(in_link, Not in_link.LinkType.TransferParameter)
            End If
            oldLinkType = in_link.LinkType

            ' Add runs its dialogues and checks against the new type, so the type must be set
            ' before the call.
            in_link.LinkType = in_linkType
            newLink = Add(in_link)
            ' A rejected add, such as a cycle or a read-only node, restores the old type and
            ' stores the link quietly without dialogues.
            If newLink Is Nothing Then
                in_link.LinkType = oldLinkType
                Add(in_link, False)
            End If
        Catch ex As Exception
            ' After an exception, the link is re-added with its old type only if it is no longer
            ' in the collection.
            If Item(in_link.FromNodeID, in_link.ToNodeID) Is Nothing Then
                in_link.LinkType = oldLinkType
                Add(in_link, False)
            End If
        End Try
        Return newLink
    End Function

    ''' <summary>
    ''' Returns the stored link, or Nothing when rejected. With in_allowCyclic set, the cycle check
    ''' is skipped and a second link between the same nodes is merged into SubLinks by
    ''' AddReferenceEx.
    ''' </summary>
    Public Function Add(ByVal in_link As KNLink, Optional ByVal in_showDialogue As Boolean = True, Optional ByVal in_allowCyclic As Boolean = False) As KNLink
        Dim fromNode As KNDesignMapNode
        Dim toKNNode As KNDesignMapNode
        Dim linkAdded As KNLink = Nothing
        If in_link Is Nothing Then Return Nothing
        ' Both endpoints must be non-empty, and a link already stored in the same direction is
        ' refused.
        If in_link.FromNodeID = "" Or in_link.ToNodeID = "" Then Return Nothing
        If Item(in_link.FromNodeID, in_link.ToNodeID) IsNot Nothing Then Return Nothing
        fromNode = m_designMap.Nodes(in_link.FromNodeID)
        toKNNode = m_designMap.Nodes(in_link.ToNodeID)
        ' May create missing end nodes and reassigns fromNode and toKNNode through ByRef. A False
        ' result means at least one end is still missing.
        If EnsureLinkedNode(fromNode, toKNNode, in_link) = False Then Return Nothing
        If Not in_allowCyclic Then
            ' Refuses the link when the from node already lies on a linked path of the to node;
            ' the check is passed False as its second argument.
            If fromNode.OnLinkedPathOf(toKNNode, False) Then
                If in_showDialogue Then Startup.KNMsgBox("NoCyclicLinksAllowed")
                Return Nothing
            End If
        End If

        ' Only an unset time, Date.MinValue, is replaced, so links loaded with a time keep it.
        If in_link.InsertTime = Date.MinValue Then in_link.InsertTime = Now
        Dim fromNodeValue As KNNode = fromNode.KNNode
        Dim toNodeValue As KNNode = toKNNode.KNNode
        ' With no type, or with the dialogue off, the link is stored directly, without parameter
        ' transfer, without replacing a reverse link, and without firing events.
        If in_link.LinkType Is Nothing Or Not in_showDialogue Then
            If in_allowCyclic Then
                AddReferenceEx(in_link)
                fromNode.OutLinks.AddReferenceEx(in_link)
                toKNNode.InLinks.AddReferenceEx(in_link)
            Else
                AddImpl(in_link)
                fromNode.OutLinks.AddReference(in_link)
                toKNNode.InLinks.AddReference(in_link)
            End If
            linkAdded = in_link
        Else
            With in_link
                ' Shows the read-only message and stores nothing when a parameter-transferring
                ' link, whose from node has parameters and is owned by this map, points to a node
                ' owned elsewhere.
                If in_showDialogue And .LinkType.TransferParameter And fromNodeValue.Parameters.Count > 0 _
                And Not toNodeValue.OwnerID = m_designMap.ID And fromNodeValue.OwnerID = m_designMap.ID Then
                    Startup.KNMsgBox("ReadOnlyNode")
                Else
                    ' TransferParameter handles a to node that already has every parameter the
                    ' from node needs; otherwise MatchParameter asks the user to map the missing
                    ' ones.
                    If in_link.LinkType.TransferParameter And in_showDialogue Then
                        If fromNode IsNot Nothing And fromNodeValue.Parameters.Count > 0 Then
                            Dim unAvailableparaList As KNParameters
                            unAvailableparaList = toKNNode.GetParametersToMatch(fromNodeValue)
                            If unAvailableparaList.Count = 0 Then
                                TransferParameter(fromNodeValue, toNodeValue)
                            Else
                                MatchParameter(fromNodeValue, toNodeValue, unAvailableparaList)
                            End If
                        End If
                    End If
                    ' From here to the end of the method, a statement that throws is skipped and
                    ' the next runs, so a failing removal or event does not stop the link being
                    ' stored.
                    On Error Resume Next
                    ' Removes any existing link in either direction, so a reverse link is replaced
                    ' by this one and a pair of opposite links never remains.
                    Remove(.FromNodeID, .ToNodeID, True)
                    Remove(.ToNodeID, .FromNodeID, True)
                    AddImpl(in_link)
                    fromNode.OutLinks.AddReference(in_link)
                    toKNNode.InLinks.AddReference(in_link)
                    linkAdded = in_link
                    If in_showDialogue Then
                        ' The new link becomes the map's current link. OnCreate actions and the
                        ' log entry are skipped in test mode.
                        m_designMap.CurrentLink = in_link

                        If Not m_designMap.TestMode Then
                            FireLinkOnCreateEvent(in_link)
                        End If
                    End If
                End If
            End With
        End If
        ' On a dashboard map, the project also gets the link whenever one was stored, whichever
        ' branch stored it.
        If m_designMap.IsDashBoard And linkAdded IsNot Nothing Then
            m_designMap.Project.AddLink(in_link)
        End If
        If Not linkAdded Is Nothing And in_showDialogue Then
            ' The status dialog appears only when the dialogue is on and the form reports that the
            ' link has attributes.
            Dim sprStatuses As frmSelectLinkCustStatuses = New frmSelectLinkCustStatuses(linkAdded)
            If sprStatuses.HasAttributes Then
                sprStatuses.ShowDialog()
            End If
        End If
        Return linkAdded
    End Function

    ''' <summary>
    ''' Stores the link only when no link with the same direction exists, so a repeated pair is
    ''' ignored. Node lists, events and the project are not touched.
    ''' </summary>
    Public Sub AddReference(ByVal in_link As KNLink)
        If in_link Is Nothing OrElse Item(in_link.FromNodeID, in_link.ToNodeID) Is Nothing Then
            AddImpl(in_link)
        End If
    End Sub

    ''' <summary>
    ''' True when a sub-link has the same from node, to node and type ID. Every sub-link and the
    ''' argument must have a LinkType.
    ''' </summary>
    Private Function SearchExistingLinks(ByVal in_link As KNLink, ByVal in_subList As ArrayList) As Boolean
        For Each subLink As KNLink In in_subList
            If subLink.FromNodeID = in_link.FromNodeID And subLink.ToNodeID = in_link.ToNodeID _
                And subLink.LinkType.ID = in_link.LinkType.ID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keeps several links between the same nodes, or a link together with its reverse. The stored
    ''' link gains a SubLinks list whose first entry is itself. For example, when A→B of type T1 is
    ''' stored and A→B of type T2 arrives, T2 is not stored; instead the T1 link's SubLinks becomes
    ''' [A→B T1, A→B T2].
    ''' </summary>
    Public Sub AddReferenceEx(ByVal in_link As KNLink)
        If in_link Is Nothing Then Return
        Dim foundlink As KNLink
        foundlink = Item(in_link.FromNodeID, in_link.ToNodeID)

        If Not foundlink Is Nothing Then
            ' A second link of the same type as the stored one is ignored.
            If foundlink.LinkType.ID <> in_link.LinkType.ID Then
                If foundlink.SubLinks Is Nothing Then
                    foundlink.SubLinks = New ArrayList
                    foundlink.SubLinks.Add(foundlink)
                    foundlink.SubLinks.Add(in_link)
                Else
                    If Not SearchExistingLinks(in_link, foundlink.SubLinks) Then
                        foundlink.SubLinks.Add(in_link)
                    End If
                End If
            End If
        Else
            ' A new direction is stored normally. Then, if the reverse direction already exists,
            ' the new link is also recorded in the reverse link's SubLinks.
            AddImpl(in_link)

            foundlink = Item(in_link.ToNodeID, in_link.FromNodeID)
            If Not foundlink Is Nothing Then 'Reverse link exists, cyclic link
                If foundlink.SubLinks Is Nothing Then
                    foundlink.SubLinks = New ArrayList
                    foundlink.SubLinks.Add(foundlink)
                    foundlink.SubLinks.Add(in_link)
                Else
                    If Not SearchExistingLinks(in_link, foundlink.SubLinks) Then
                        foundlink.SubLinks.Add(in_link)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes only from this table, without events, node lists or project update. The node link
    ''' lists use it so that removal does not recurse.
    ''' </summary>
    Friend Sub RemoveReference(ByVal in_link As KNLink)
        Remove(in_link.FromNodeID, in_link.ToNodeID, False)
    End Sub

    ''' <summary>
    ''' Shows the parameter-mapping form. For each chosen pair, the to node's parameter named by
    ''' MappedID is filled with a copy of the from node's parameter whose ID is ID. Matches with no
    ''' source parameter are skipped.
    ''' </summary>
    Private Sub MatchParameter(ByVal in_fromKNNode As KNNode, ByVal in_toKNNode As KNNode, ByVal in_emptyParas As KNParameters)
        Dim matchForm As frmAssignParameter
        matchForm = New frmAssignParameter()
        matchForm.AvailableList = in_fromKNNode.Parameters
        matchForm.EmptyParameterList = in_emptyParas
        matchForm.ShowDialog()
        If Not matchForm.Canceled Then
            Dim masterPara As KNParameter
            Dim asstPara As KNParameter
            Dim newPara As KNParameter
            Dim id As KNIDMap
            For Each id In matchForm.Matches
                masterPara = in_fromKNNode.Parameters(id.ID)
                If masterPara Is Nothing Then Continue For
                ' A plain parameter is copied as is. A referenced one takes the value and unit of
                ' the parameter it refers to, and its reference is cleared.
                If masterPara.ReferenceID = "" Then
                    m_designMap.Nodes(in_toKNNode.ID).AssignParameter(id.MappedID, masterPara.Clone)
                Else
                    asstPara = masterPara.GetReferredParameter(Nothing)
                    newPara = masterPara.Clone()

                    If Not asstPara Is Nothing Then
                        newPara.Value = asstPara.Value
                        newPara.Unit = asstPara.Unit
                    End If
                    newPara.Reference = ""
                    m_designMap.Nodes(in_toKNNode.ID).AssignParameter(id.MappedID, newPara)
                End If
            Next
        End If
        matchForm.Close()
    End Sub

    ''' <summary>
    ''' Candidates are the from node's parameters that the to node lacks, plus its condition
    ''' parameter when the to node lacks that ID. The condition parameter's Value is first set to
    ''' the text of IsConditionSatisfied.
    ''' </summary>
    Private Sub TransferParameter(ByVal in_fromKNNode As KNNode, ByVal in_toKNNode As KNNode)
        Dim result As DialogResult
        Dim selectParameterForm As frmSelectParameter
        Dim temps As KNParameters
        temps = in_fromKNNode.Parameters.ExcludeParameters(in_toKNNode.Parameters)
        If in_fromKNNode.ConditionParameter IsNot Nothing AndAlso in_toKNNode.Parameters(in_fromKNNode.ConditionParameter.ID) Is Nothing Then
            in_fromKNNode.ConditionParameter.Value = in_fromKNNode.IsConditionSatisfied.ToString
            temps.Add(in_fromKNNode.ConditionParameter)
        End If

        Dim masterPara As KNParameter
        Dim asstPara As KNParameter
        Dim newPara As KNParameter
        ' Nothing happens when there are no candidates or the to node is owned by another map.
        If temps.Count > 0 And in_toKNNode.OwnerID = m_designMap.ID Then
            selectParameterForm = New frmSelectParameter()
            selectParameterForm.Parameters = temps
            ' A CAD to node allows only one parameter to be selected.
            selectParameterForm.SingleSelection = in_toKNNode.NodeType.IsCAD
            result = selectParameterForm.ShowDialog()
            If DialogResult.OK = result Then
                If selectParameterForm.SelectedParameters.Count > 0 Then
                    For Each masterPara In selectParameterForm.SelectedParameters
                        ' Each copy loses its default reference and becomes editable, and is
                        ' renamed to its TransferName when the from node asks for a rename.
                        newPara = masterPara.Clone()
                        newPara.DefaultIDRef = Nothing
                        newPara.IsReadOnly = False 'True copy editable attrib
                        If in_fromKNNode.RenameParameterForTransfer(DesignMap, newPara) Then
                            newPara.Name = newPara.TransferName
                        End If
                        ' A name already present on the to node is reported and skipped, so
                        ' existing parameters are never overwritten. CAD nodes go through
                        ' UpdateCADParameter and all others through Add.
                        If in_toKNNode.Parameters.GetByName(newPara.Name) Is Nothing Then
                            If newPara.ReferenceID = "" Then
                                If in_toKNNode.NodeType.IsCAD Then
                                    in_toKNNode.Parameters.UpdateCADParameter(newPara)
                                Else
                                    in_toKNNode.Parameters.Add(newPara)
                                End If
                            Else
                                ' A referenced parameter is copied by its resolved value and unit,
                                ' with reference and direction cleared, so the copy no longer
                                ' depends on the source. One whose reference resolves to nothing
                                ' is copied without a value.
                                asstPara = in_fromKNNode.Parameters(masterPara.ID).GetReferredParameter(Nothing)
                                If Not asstPara Is Nothing Then
                                    newPara.Value = asstPara.Value
                                    newPara.Unit = asstPara.Unit
                                Else
                                    newPara.ReferenceID = ""
                                End If
                                newPara.Reference = ""
                                newPara.Direction = ""
                                If in_toKNNode.NodeType.IsCAD Then
                                    in_toKNNode.Parameters.UpdateCADParameter(newPara)
                                Else
                                    in_toKNNode.Parameters.Add(newPara)
                                End If
                            End If
                        Else
                            Startup.KNMsgBox("DuplicateParameterName", MsgBoxStyle.OkOnly, {newPara.Name})
                        End If
                    Next
                    ' Runs only when at least one parameter was selected. It clears the to node's
                    ' action answers, creates a new version and copies the latest revision onto
                    ' the map's node entry.
                    in_toKNNode.ActionAnswers = New ArrayList
                    in_toKNNode.CreateNewVersion(False, New ArrayList)
                    m_designMap.Nodes(in_toKNNode.ID).Revision = in_toKNNode.LatestRevision
                End If
            End If
            selectParameterForm.Close()
        End If
    End Sub

    ''' <summary>
    ''' Makes sure both end nodes exist in the map, adding them by ID when missing, except in viewer
    ''' mode where nothing is created. Returns True only when both nodes are present.
    ''' </summary>
    Private Function EnsureLinkedNode(ByRef in_fromNode As KNDesignMapNode, ByRef in_toNode As KNDesignMapNode, ByVal in_link As KNLink) As Boolean
        Dim IDMapIndex As Integer
        If m_designMap.IsDMViewer = False Then
            If in_fromNode Is Nothing Then
                IDMapIndex = m_designMap.Nodes.Add(in_link.FromNodeID, True)
                in_fromNode = m_designMap.Nodes(IDMapIndex)
            End If
            If Not in_fromNode Is Nothing And in_toNode Is Nothing Then
                ' A missing to node is created only for a link type that is not on the critical
                ' path, or for a parameter-transferring link whose from node has parameters and is
                ' owned by another map. Otherwise the read-only message is shown and the result is
                ' False.
                If Not in_link.LinkType.CriticalPath Or (in_link.LinkType.TransferParameter And _
                in_fromNode.KNNode.Parameters.Count > 0 And Not in_fromNode.KNNode.OwnerID = m_designMap.ID) Then
                    IDMapIndex = m_designMap.Nodes.Add(in_link.ToNodeID, True)
                    in_toNode = m_designMap.Nodes(IDMapIndex)
                Else
                    Startup.KNMsgBox("ReadOnlyNode")
                End If
            End If
        End If
        Return Not in_fromNode Is Nothing And Not in_toNode Is Nothing
    End Function

    ''' <summary>
    ''' Gets the action IDs for the link's type and event name, then collects their answers for this
    ''' map. Any exception, including a node missing from the cache, gives Nothing.
    ''' </summary>
    Private Function FireLinkEvent(ByVal in_link As KNLink, ByVal in_eventType As String) As ArrayList
        Dim answers As ArrayList
        If in_link Is Nothing Then Return Nothing
        Try
            Dim actions As Actions = Startup.g_system.GetActions()
            Dim ids As ArrayList = actions.GetActionsForLink(in_link.LinkType, in_eventType)
            Dim fromNode As String = Startup.g_nodeCache.GetNode(in_link.FromNodeID, False, False).ShortText
            Dim toNode As String = Startup.g_nodeCache.GetNode(in_link.ToNodeID, False, False).ShortText
            ' The description reads, for example, "OnCreate link from X to Y", with the ShortText
            ' of each node.
            answers = actions.GetActionAnswers(ids, m_designMap, "", in_eventType & " link from " & fromNode & " to " & toNode)
        Catch ex As Exception
            Return Nothing
        End Try
        Return answers
    End Function

    ''' <summary>
    ''' Runs the OnCreate actions and appends a log entry that records the link's ends, type, both
    ''' current revisions, the current user and any answers. Both nodes must be in the map.
    ''' </summary>
    Private Sub FireLinkOnCreateEvent(ByVal in_link As KNLink)
        Dim answers As ArrayList
        Dim fromNodeValue As KNNode = m_designMap.Nodes(in_link.FromNodeID).KNNode
        Dim toKNNodeValue As KNNode = m_designMap.Nodes(in_link.ToNodeID).KNNode

        answers = FireLinkEvent(in_link, "OnCreate")

        Dim linkLog As KNLinkLog = New KNLinkLog()

        linkLog.FromNodeID = in_link.FromNodeID
        linkLog.ToNodeID = in_link.ToNodeID
        linkLog.LinkTypeID = in_link.LinkType.ID
        linkLog.FromNodeRevision = fromNodeValue.CurrentRevision()
        linkLog.ToNodeRevision = toKNNodeValue.CurrentRevision()
        linkLog.IsAdd = True

        linkLog.UserID = Startup.g_currentUser.ID
        ' The action time is left as 0, and an empty answer list is not attached.
        linkLog.ActionTime = 0

        If Not answers Is Nothing AndAlso answers.Count > 0 Then
            linkLog.SetNewEventAnswer(answers)
        End If

        Startup.g_linkLogs.AddLinkLog(linkLog)
    End Sub

    ''' <summary>
    ''' Builds the same kind of log entry as FireLinkOnCreateEvent but with IsAdd False. The map's
    ''' current link is set to the removed link before any action answers are collected.
    ''' </summary>
    Private Sub FireLinkOnRemoveEvent(ByVal in_link As KNLink)
        m_designMap.CurrentLink = in_link

        Dim answers As ArrayList
        Dim fromRevision As Integer = 0
        Dim toRevision As Integer = 0

        ' When either node or its KNNode is gone, no actions run and nothing is logged; the
        ' current link is still set.
        Dim fromNodeValue As KNDesignMapNode = m_designMap.Nodes(in_link.FromNodeID)
        Dim toKNNodeValue As KNDesignMapNode = m_designMap.Nodes(in_link.ToNodeID)
        'Obj may have been removed
        If Not (fromNodeValue Is Nothing OrElse fromNodeValue.KNNode Is Nothing OrElse toKNNodeValue Is Nothing OrElse toKNNodeValue.KNNode Is Nothing) Then
            fromRevision = fromNodeValue.KNNode.CurrentRevision()
            toRevision = toKNNodeValue.KNNode.CurrentRevision()

            answers = FireLinkEvent(in_link, "OnRemove")
            Dim linkLog As KNLinkLog = New KNLinkLog()

            linkLog.FromNodeID = in_link.FromNodeID
            linkLog.ToNodeID = in_link.ToNodeID
            linkLog.LinkTypeID = in_link.LinkType.ID
            linkLog.FromNodeRevision = fromRevision
            linkLog.ToNodeRevision = toRevision
            linkLog.IsAdd = False

            linkLog.UserID = Startup.g_currentUser.ID
            linkLog.ActionTime = 0

            If Not answers Is Nothing AndAlso answers.Count > 0 Then
                linkLog.SetNewEventAnswer(answers)
            End If

            Startup.g_linkLogs.AddLinkLog(linkLog)
        End If
    End Sub

    ''' <summary>
    ''' Returns copies of the links inserted at or before the given time. A link with an unset time,
    ''' Date.MinValue, is always included.
    ''' </summary>
    Friend Function GetSnapShot(ByVal in_date As Date) As ArrayList
        Dim snapShotLinks As ArrayList
        snapShotLinks = New ArrayList
        For Each link As KNLink In Me
            If link.InsertTime <= in_date Then
                snapShotLinks.Add(link.Clone())
            End If
        Next
        Return snapShotLinks
    End Function

    ''' <summary>
    ''' Returns False when no map is set, no link exists in this direction, or any step throws. The
    ''' stored link is the one removed, so in_link only needs the right IDs.
    ''' </summary>
    Public Function Remove(ByVal in_link As KNLink, Optional ByRef in_keepParameter As Boolean = False) As Boolean
        Dim result As Boolean = True
        Try
            Dim modifiedLink As KNLink = Me.Item(in_link.FromNodeID, in_link.ToNodeID)
            If m_designMap Is Nothing Then Return False
            Dim fromNode As KNDesignMapNode = m_designMap.Nodes(in_link.FromNodeID)
            Dim toNode As KNDesignMapNode = m_designMap.Nodes(in_link.ToNodeID)
            If Not modifiedLink Is Nothing Then
                If Not modifiedLink.LinkType() Is Nothing Then
                    ' Only typed links run OnRemove and can lose transferred parameters;
                    ' parameters stay when in_keepParameter is True.
                    FireLinkOnRemoveEvent(modifiedLink)
                    If Not fromNode Is Nothing And Not toNode Is Nothing And modifiedLink.LinkType.TransferParameter And Not in_keepParameter Then toNode.RemoveTransferedParameter(fromNode, fromNode.KNNode.Parameters)
                End If
                ' Node link lists are cleared before the table entry is removed, and the final
                ' removal also updates the project on a dashboard map.
                If Not fromNode Is Nothing Then fromNode.OutLinks.RemoveReference(modifiedLink)
                If Not toNode Is Nothing Then toNode.InLinks.RemoveReference(modifiedLink)
                Remove(in_link.FromNodeID, in_link.ToNodeID, True)
            Else
                result = False
            End If
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Renames a node ID on every link that uses it. Keys are built from the IDs, so the table is
    ''' emptied and every link is stored again under its new key.
    ''' </summary>
    Friend Function ReplaceID(ByVal in_oldID As String, ByVal in_newID As String) As Boolean
        Dim links As ArrayList = ToArray()
        m_items.Clear()
        For Each link As KNLink In links
            If link.FromNodeID = in_oldID Then
                link.FromNodeID = in_newID
            End If
            If link.ToNodeID = in_oldID Then
                link.ToNodeID = in_newID
            End If
            AddImpl(link)
        Next
    End Function

    ''' <summary>
    ''' The copy shares the same KNLink objects and the same DesignMap, but has its own table.
    ''' </summary>
    Public Function Clone() As KNDesignMapLinks
        Dim newItems As KNDesignMapLinks
        newItems = New KNDesignMapLinks
        For Each link As KNLink In Me
            newItems.AddReference(link) 'Avoid the dup link
        Next
        newItems.DesignMap = m_designMap
        Return newItems
    End Function

    ''' <summary>
    ''' Reads a "links" element into the table through AddImpl, so no node lists, cycle checks or
    ''' events are involved. Each link needs fromID, toID and type in that order; serial numbers are
    ''' skipped; insertTime and statusList are optional.
    ''' </summary>
    Friend Sub Load(ByVal reader As Xml.XmlTextReader)
        Dim link As KNLink
        Dim value As String
        ' Dates are parsed with en-US culture to match Save.
        Dim utCIE As Object = New System.Globalization.CultureInfo("en-US", False)
        If "links" = reader.Name Then
            If reader.IsEmptyElement Then
                reader.Skip()
            Else
                reader.ReadStartElement("links")
                Try
                    ' An error stops reading the rest of the links and is passed on to the caller.
                    Do While Not reader.EOF() And "link" = reader.Name
                        link = New KNLink
                        reader.ReadStartElement("link")
                        reader.ReadStartElement("fromID")
                        link.FromNodeID = reader.ReadString()
                        reader.ReadEndElement()
                        If reader.Name = "fromSerialNo" Then
                            reader.ReadStartElement("fromSerialNo")
                            reader.Skip()
                            reader.ReadEndElement()
                        End If
                        reader.ReadStartElement("toID")
                        link.ToNodeID = reader.ReadString()
                        reader.ReadEndElement()
                        If reader.Name = "toSerialNo" Then
                            reader.ReadStartElement("toSerialNo")
                            reader.Skip()
                            reader.ReadEndElement()
                        End If
                        reader.ReadStartElement("type")
                        If Not reader.IsEmptyElement Then
                            value = reader.ReadString()
                            ' An unknown type ID gets a placeholder type named "Undefined" that
                            ' transfers parameters, is not on the critical path and affects
                            ' direction.
                            link.LinkType = Startup.g_linkTypes().GetLinkTypeByID(value)
                            If link.LinkType Is Nothing Then
                                link.LinkType = New KNLinkType()
                                link.LinkType.AffectAsDirection = True
                                link.LinkType.CriticalPath = False
                                link.LinkType.ID = "KNDB0"
                                link.LinkType.Name = "Undefined"
                                link.LinkType.TransferParameter = True
                            End If
                            reader.ReadEndElement()
                        End If
                        If reader.Name = "insertTime" Then
                            If Not reader.IsEmptyElement Then
                                link.InsertTime = Date.Parse(reader.ReadString, utCIE)
                                reader.ReadEndElement()
                            End If
                        End If
                        If reader.Name = "statusList" Then
                            If Not reader.IsEmptyElement Then
                                reader.ReadStartElement("statusList")
                                If Not reader.IsEmptyElement Then
                                    Do While Not reader.EOF() And "status" = reader.Name
                                        value = reader.ReadString()
                                        link.CustomStatuses.Add(value)
                                        reader.ReadEndElement()
                                    Loop
                                    link.AttributesUpdated()
                                    reader.ReadEndElement()
                                End If
                            Else
                                reader.Skip()
                            End If
                        End If
                        reader.ReadEndElement()
                        ' A link from a node to itself is read but not stored.
                        If link.ToNodeID <> link.FromNodeID Then AddImpl(link)
                    Loop
                Catch ex As Exception
                    Throw
                End Try
                reader.ReadEndElement()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes each link as fromID, toID, type, insertTime and statusList, which is the order Load
    ''' expects. Every link must have a LinkType.
    ''' </summary>
    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        Dim utCIE As Object = New System.Globalization.CultureInfo("en-US", False)
        writer.WriteStartElement("links")
        Dim value As String
        For Each link As KNLink In Me
            writer.WriteStartElement("link")
            writer.WriteStartElement("fromID")
            writer.WriteString(link.FromNodeID)
            writer.WriteEndElement()
            writer.WriteStartElement("toID")
            writer.WriteString(link.ToNodeID)
            writer.WriteEndElement()
            writer.WriteStartElement("type")
            writer.WriteString(link.LinkType.ID)
            writer.WriteEndElement()
            writer.WriteStartElement("insertTime")
            ' The en-US culture keeps the date text readable by Load on any machine.
            writer.WriteString(link.InsertTime.ToString(utCIE))
            writer.WriteEndElement()

            writer.WriteStartElement("statusList")
            For Each value In link.CustomStatuses
                writer.WriteStartElement("status")
                writer.WriteString(value)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
    End Sub

End Class
