''' <summary>
''' Holds one node's place in a KNDesignMap: its ID, the revision it is pinned to, its display state
''' and cached link lists, while the KNNode itself is resolved on demand from an offline node, a
''' test node or the global node cache. Editing operations change the KNNode and, outside test mode,
''' create a new version and pin it through Revision, whose setter notifies the map; in test mode
''' they only raise an appearance notification. Parameter values move along TransferParameter links:
''' PropagateChanges lets the map find affected nodes and documents and then refreshes nodes bound
''' to those documents, while UpdateFromTransferedParamters and RemoveTransferedParameter pull
''' values from upstream or remove them. Affected, Affecting and Critical walk CriticalPath links
''' recursively and collect clones into shared output sets. The KNTagInterface members forward to
''' Tag and swallow any exception.
''' </summary>
<CLSCompliant(True)> _
Public Class KNDesignMapNode
    Implements KNTagInterface
    Implements IDisposable

    ''' <summary>
    ''' Owning map. Most members read its ID, TestMode, Links or Nodes without a null check, so they
    ''' expect the node to be attached.
    ''' </summary>
    Private m_designMap As KNDesignMap
    ''' <summary>
    ''' Key used for the node cache lookup and for matching link endpoints; only ReplaceID changes
    ''' it after construction.
    ''' </summary>
    Private m_ID As String
    ''' <summary>
    ''' Revision of the KNNode this map node is pinned to, compared with the node's CurrentRevision
    ''' and LatestRevision to decide whether it is out of date.
    ''' </summary>
    Private m_revision As Long
    ''' <summary>
    ''' Node used while the map is in TestMode; built by CreateTestNode and replaced wholesale by
    ''' Update in test mode.
    ''' </summary>
    Private m_testNode As KNNode
    ''' <summary>
    ''' Once the KNNode setter runs, m_offLine becomes True and KNNode returns this node from then
    ''' on; only that setter and Clone write the flag.
    ''' </summary>
    Private m_offLineNode As KNNode
    Private m_offLine As Boolean = False

    ''' <summary>
    ''' Lazily built subsets of the map's links, Nothing until OutLinks or InLinks is first read,
    ''' and reset to Nothing by detaching or ReplaceID.
    ''' </summary>
    Private m_outLinks As KNDesignMapLinks
    Private m_inLinks As KNDesignMapLinks
    Private m_impacted As Boolean
    Private m_impactedReason As String
    ''' <summary>
    ''' Stays at the DateTime default until the node is first attached to a map; Clone overwrites it
    ''' with the source's value.
    ''' </summary>
    Public InsertTime As DateTime = Nothing
    Public Tag As Object

    ''' <summary>
    ''' Normal-mode and test-mode display properties are kept apart so test-mode styling never
    ''' replaces the normal one; both are created lazily and disposed in Dispose.
    ''' </summary>
    Private m_displayProperty As KNNodeDisplayProperty
    Private m_extended As Boolean = False
    Private m_testDisplayProperty As KNNodeDisplayProperty
    Public Duplicated As Boolean = False
    Private m_autoUpdate As Boolean = False
    ''' <summary>
    ''' Kept non-negative by the SuggestedLocation setter.
    ''' </summary>
    Private m_suggestedLocation As PointF = New PointF(0, 0)

#Region "IDisposable Support"
    Private m_disposedValue As Boolean ' To detect redundant calls


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Display properties are disposed only when called from Dispose(); the disposed flag is still
    ''' set on the finalizer path, so a later call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.m_disposedValue Then
            If disposing Then
                If Not m_displayProperty Is Nothing Then
                    m_displayProperty.Dispose()
                End If
                If Not m_testDisplayProperty Is Nothing Then
                    m_testDisplayProperty.Dispose()
                End If
            End If

        End If
        Me.m_disposedValue = True
    End Sub

#End Region

    ''' <summary>
    ''' Sets the flag without the appearance notification the AutoUpdate setter raises, so it also
    ''' works while the node is detached.
    ''' </summary>
    Public Function SetAutoUpdate(ByVal value As Boolean)
        m_autoUpdate = value
    End Function
    ''' <summary>
    ''' The getter can clear the stored flag for good: with no KNNode, or for a node owned by this
    ''' map that has no legacy object, m_autoUpdate is reset to False and stays False until set
    ''' again.
    ''' </summary>
    Public Property AutoUpdate() As Boolean
        Get
            If m_autoUpdate Then
                If KNNode Is Nothing Then
                    m_autoUpdate = False
                ElseIf Not DesignMap Is Nothing AndAlso (KNNode.LegacyObject Is Nothing And KNNode.OwnerID = DesignMap.ID) Then
                    m_autoUpdate = False
                End If
            End If
            Return m_autoUpdate
        End Get
        Set(ByVal Value As Boolean)
            m_autoUpdate = Value
            ' Needs an attached map, since the notification goes straight to m_designMap.
            m_designMap.NotifyNodeAppearanceChange(m_ID)
        End Set
    End Property

    ''' <summary>
    ''' Returns the test-mode property when the map is in TestMode and also when the node is
    ''' detached, because the normal branch requires a non-null map; either property is created on
    ''' first read.
    ''' </summary>
    Public Property DisplayProperty() As KNNodeDisplayProperty
        Get
            If Not m_designMap Is Nothing AndAlso Not m_designMap.TestMode Then
                If m_displayProperty Is Nothing Then
                    m_displayProperty = New KNNodeDisplayProperty(Me)
                End If
                Return m_displayProperty
            Else
                If m_testDisplayProperty Is Nothing Then
                    m_testDisplayProperty = New KNNodeDisplayProperty(Me)
                End If
                Return m_testDisplayProperty
            End If
        End Get
        Set(ByVal Value As KNNodeDisplayProperty)
            ' Unlike the getter, the setter reads m_designMap.TestMode directly, so it needs an
            ' attached map.
            If Not m_designMap.TestMode Then
                m_displayProperty = Value
                m_designMap.NotifyNodeAppearanceChange(m_ID)
            Else
                m_testDisplayProperty = Value
                m_designMap.NotifyNodeAppearanceChange(m_ID)
            End If

        End Set

    End Property

    Public Property SuggestedLocation() As PointF
        Get
            Return m_suggestedLocation
        End Get
        Set(ByVal In_value As PointF)
            ' Negative coordinates are clamped to zero on each axis, e.g. (-5, 12) is stored as
            ' (0, 12).
            m_suggestedLocation = New PointF(System.Math.Max(0, In_value.X), System.Math.Max(0, In_value.Y))
        End Set
    End Property

    ''' <summary>
    ''' Becomes True as soon as DisplayProperty is read once outside test mode, because that read
    ''' creates m_displayProperty; Extend and TrimExtend perform such a read.
    ''' </summary>
    Public ReadOnly Property HasCustomizedDisplyProperty() As Boolean
        Get
            Return Not m_displayProperty Is Nothing
        End Get
    End Property
    Public Property DesignMap() As KNDesignMap
        Get
            Return m_designMap
        End Get
        Set(ByVal Value As KNDesignMap)
            ' Stamps InsertTime only on the first assignment to a different map; the comparison
            ' with Nothing tests against the DateTime default, and both operands of And are
            ' evaluated.
            If m_designMap IsNot Value And InsertTime = Nothing Then
                InsertTime = Now
            End If
            m_designMap = Value
            ' Detaching clears and drops the cached link lists, so InLinks/OutLinks rebuild them
            ' from a later map.
            If m_designMap Is Nothing Then
                If Not m_inLinks Is Nothing Then
                    m_inLinks.Clear()
                    m_inLinks = Nothing
                End If

                If Not m_outLinks Is Nothing Then
                    m_outLinks.Clear()
                    m_outLinks = Nothing
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Goes through KNNode, so it fails when no node can be resolved.
    ''' </summary>
    Public ReadOnly Property LegacyObject() As KNLegacyObject
        Get
            Return KNNode.LegacyObject
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return m_ID
        End Get
    End Property

    ''' <summary>
    ''' Link endpoints in the map are renamed first while the old ID is still known; the cached
    ''' lists are then dropped because they were filtered by the old ID and are rebuilt on next
    ''' read.
    ''' </summary>
    Friend Sub ReplaceID(ByVal in_id As String)
        m_designMap.Links.ReplaceID(m_ID, in_id)
        m_ID = in_id
        m_outLinks = Nothing
        m_inLinks = Nothing
    End Sub

    Public Property Revision() As Long
        Get
            Return m_revision
        End Get
        Set(ByVal In_value As Long)
            Dim changed As Boolean

            ' The map is notified only when the value actually changes, so setting the same
            ' revision again causes no refresh.
            changed = m_revision <> In_value
            m_revision = In_value
            If changed Then
                m_designMap.NotifyNodeChange(ID)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built once by scanning every map link for FromNodeID equal to this ID; links added to the
    ''' map afterwards show up only if the cache is reset or the caller also adds them here, as
    ''' Split does.
    ''' </summary>
    Public ReadOnly Property OutLinks() As KNDesignMapLinks
        Get
            Dim aLink As KNLink
            If m_outLinks Is Nothing Then
                m_outLinks = New KNDesignMapLinks
                m_outLinks.DesignMap = m_designMap

                For Each aLink In m_designMap.Links
                    If aLink.FromNodeID = m_ID Then
                        m_outLinks.AddReference(aLink)
                    End If

                Next
            End If


            Return m_outLinks
        End Get
    End Property

    ''' <summary>
    ''' Same caching as OutLinks but keyed on ToNodeID; it needs an attached map on first read
    ''' because it enumerates m_designMap.Links.
    ''' </summary>
    Public ReadOnly Property InLinks() As KNDesignMapLinks
        Get
            Dim aLink As KNLink
            If m_inLinks Is Nothing Then
                m_inLinks = New KNDesignMapLinks
                m_inLinks.DesignMap = m_designMap
                For Each aLink In m_designMap.Links
                    If aLink.ToNodeID = m_ID Then
                        m_inLinks.AddReference(aLink)
                    End If
                Next
            End If

            Return m_inLinks
        End Get
    End Property

    ''' <summary>
    ''' Resolution order: an offline node wins; then the test node in TestMode, which may be
    ''' Nothing; then the cache with second argument False while the map is starting test mode or
    ''' has a Document; otherwise, including when detached, the cache with second argument True.
    ''' </summary>
    Public Property KNNode() As KNNode
        Get
            If m_offLine Then
                Return m_offLineNode
            Else
                If Not m_designMap Is Nothing AndAlso m_designMap.TestMode Then
                    Return m_testNode
                Else
                    If Not m_designMap Is Nothing AndAlso (m_designMap.TestModeStarting OrElse Not m_designMap.Document Is Nothing) Then
                        Return g_nodeCache.GetNode(m_ID, False, False)
                    End If
                End If
            End If

            Return g_nodeCache.GetNode(m_ID, True, False)
        End Get
        Set(ByVal value As KNNode)
            ' Assigning marks the node offline even when value is Nothing, after which the getter
            ' returns Nothing.
            m_offLine = True
            m_offLineNode = value
        End Set
    End Property

    ''' <summary>
    ''' Copies identity, revision, tag, map, offline state, auto-update flag, suggested location and
    ''' a re-owned copy of the normal display property; the test node, test display property, cached
    ''' links, impact state and extension flag are not copied.
    ''' </summary>
    Public Function Clone() As KNDesignMapNode
        Dim aClone As KNDesignMapNode

        aClone = New KNDesignMapNode(m_ID, m_revision)
        aClone.Tag = Tag
        ' Assigning the map stamps the clone's InsertTime with Now, which the next line replaces
        ' with the source's value.
        aClone.DesignMap = m_designMap
        aClone.InsertTime = InsertTime
        aClone.m_offLineNode = m_offLineNode
        aClone.m_offLine = m_offLine
        aClone.m_autoUpdate = m_autoUpdate
        If Not m_displayProperty Is Nothing Then
            aClone.m_displayProperty = m_displayProperty.Clone(aClone)
        End If
        aClone.m_suggestedLocation = m_suggestedLocation
        Return aClone
    End Function

    ''' <summary>
    ''' IsOutOfDate is evaluated first and can itself call AcceptNodeChange; when the node is still
    ''' behind, the test node is made from the pinned revision rather than the current one.
    ''' </summary>
    Friend Sub CreateTestNode(ByVal in_OpenTestDocumentTable As Hashtable)
        Dim aNode As KNNode
        If IsOutOfDate Then
            aNode = KNNode.GetRevision(m_revision)

            If Not aNode Is Nothing Then
                m_testNode = aNode.CreateTestNode(m_designMap.TestKey)
                m_testNode.OpenTestDocumentTable = in_OpenTestDocumentTable
            Else
                ' When the pinned revision cannot be fetched the test node stays Nothing, so
                ' KNNode returns Nothing in test mode and callers that check for it show
                ' NodeNotInDesignMap.
                m_testNode = Nothing
            End If
        Else
            m_testNode = KNNode.CreateTestNode(m_designMap.TestKey)
            m_testNode.OpenTestDocumentTable = in_OpenTestDocumentTable
        End If

    End Sub


    ''' <summary>
    ''' Foreign non-component nodes follow CurrentRevision, while components and nodes owned by this
    ''' map follow LatestRevision. E.g. an own node pinned at 3 with LatestRevision 5 takes the
    ''' change path; a foreign node pinned at 5 whose current is 5 does nothing even if its latest
    ''' is 6.
    ''' </summary>
    Public Sub AcceptNodeChange()
        Dim in_knNewNode, aNode As KNNode
        Dim in_ans As ArrayList

        aNode = KNNode
        If aNode Is Nothing Then
            KNMsgBox("NodeNotInDesignMap", m_ID)
            Exit Sub
        End If

        If (aNode.OwnerID <> m_designMap.ID And Not aNode.NodeType.IsComponent AndAlso m_revision <> aNode.CurrentRevision) _
            OrElse (m_revision <> aNode.LatestRevision AndAlso (aNode.NodeType.IsComponent OrElse aNode.OwnerID = m_designMap.ID)) Then
            ' A removed node from another owner is taken over: after a successful server-side
            ' transfer the status is reset, a new version is created and pinned; if the transfer
            ' fails nothing else happens.
            If aNode.Status.ToLower = "removed" AndAlso aNode.OwnerID <> m_designMap.ID Then
                If g_client.TransferOwner(ID, KNNode.OwnerID, m_designMap.ID) Then
                    aNode.OwnerID = m_designMap.ID
                    aNode.Status = "0"
                    aNode.CreateNewVersion(False, New ArrayList)
                    Revision = aNode.CurrentRevision
                    Exit Sub
                End If
            Else

                aNode.ResetOutOfSyncStatus()
                If Not aNode.NodeType.IsComponent Then
                    ' in_knNewNode is the comparison baseline: the live node in test mode,
                    ' otherwise the old pinned revision, so the change check compares the current
                    ' node against what the map showed before.
                    If m_designMap.TestMode Then
                        in_knNewNode = aNode
                    Else
                        in_knNewNode = aNode.GetRevision(m_revision)
                    End If

                    ' The check-out dialog runs with its excelOnly argument True and can cancel
                    ' the whole acceptance; when the pinned revision cannot be fetched the dialog
                    ' is skipped, and CheckIfNeedPropagate then returns False outside test mode.
                    If in_knNewNode Is Nothing OrElse CanCheckOutAllAffected(in_knNewNode, True) Then
                        ' A foreign node moves to its committed current revision, an own node to
                        ' its latest, the latter also refreshing the node's appearance.
                        If aNode.OwnerID <> m_designMap.ID Then
                            Revision = aNode.CurrentRevision
                        Else
                            Revision = aNode.LatestRevision
                            m_designMap.NotifyNodeAppearanceChange(m_ID)
                        End If

                        in_ans = aNode.ActionAnswers

                        If CheckIfNeedPropagate(in_knNewNode) Then
                            PropagateChanges(in_ans, True)
                        End If

                    End If
                Else
                    ' Components skip the check-out and propagation steps: they just pin the
                    ' latest revision and ask the map's component object to refresh.
                    Revision = aNode.LatestRevision
                    m_designMap.GetComponent(m_ID).Refresh()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' isRef tells CreateNewVersion whether the assigned parameter ends up with a non-empty
    ''' Reference. Propagation runs after every successful assignment, in either mode, without
    ''' checking whether anything changed.
    ''' </summary>
    Public Sub AssignParameter(ByVal in_paraID As String, ByVal in_newPara As KNParameter)
        Dim testPara As KNParameter
        Dim in_knNewNode As KNNode
        Dim isRef As Boolean = False
        Dim in_ans As ArrayList


        in_knNewNode = KNNode
        If in_knNewNode Is Nothing Then
            KNMsgBox("NodeNotInDesignMap", ID)
            Exit Sub
        End If

        in_knNewNode.Parameters.AssignParameter(in_paraID, in_newPara)
        testPara = in_knNewNode.Parameters.Item(in_paraID)
        If Not testPara Is Nothing Then
            isRef = testPara.Reference <> ""
        End If
        If Not m_designMap.TestMode Then
            in_knNewNode.CreateNewVersion(isRef, New ArrayList)
            Revision = in_knNewNode.LatestRevision
        Else
            m_designMap.NotifyNodeAppearanceChange(m_ID)
        End If


        in_ans = in_knNewNode.ActionAnswers
        PropagateChanges(in_ans, False)

    End Sub

    ''' <summary>
    ''' Candidates come from upstream nodes reached by TransferParameter in-links; a parameter this
    ''' node already has, or one already collected from an earlier upstream node, is skipped, so the
    ''' first upstream node wins for each ID.
    ''' </summary>
    Public Sub ImportParameter()
        Dim aPara, newPara As KNParameter
        Dim newRefPara, refPara As KNParameter
        Dim paraSet As New KNParameters
        Dim inLinkList As KNDesignMapLinks
        Dim aLink As KNLink
        Dim paras, inNodeParas As KNParameters
        Dim newParaForm As frmSelectParameter
        Dim inNode As KNNode
        Dim oneOKNode As KNNode
        inLinkList = InLinks

        oneOKNode = KNNode
        ' paras is this node's set during collection; it is reassigned later to an upstream node's
        ' set while applying selections.
        paras = oneOKNode.Parameters
        For Each aLink In inLinkList
            If aLink.LinkType.TransferParameter Then
                inNode = m_designMap.Nodes(aLink.FromNodeID).KNNode
                inNodeParas = inNode.Parameters
                For Each aPara In inNodeParas
                    If paras.Has(aPara.ID) Then Continue For

                    If paraSet.Has(aPara.ID) Then Continue For

                    If aPara.ReferenceID = "" Then
                        newPara = aPara.Clone
                        inNode.RenameParameterForTransfer(DesignMap, newPara)

                        paraSet.Add(newPara)
                    Else
                        ' A referencing parameter is offered with the value and unit of the
                        ' parameter it refers to, so the imported copy does not depend on the
                        ' reference.
                        refPara = aPara.GetReferredParameter(New KNParameters)
                        newRefPara = aPara.Clone
                        newRefPara.Value = refPara.Value
                        newRefPara.Unit = refPara.Unit
                        inNode.RenameParameterForTransfer(DesignMap, newRefPara)
                        paraSet.Add(newRefPara)
                    End If
                Next
                If Not inNode.ConditionParameter Is Nothing Then
                    If paras.Item(inNode.ConditionParameter.ID) Is Nothing Then
                        ' The upstream condition parameter object itself gets its Value set to the
                        ' condition's state as text and is added as is, not cloned.
                        inNode.ConditionParameter.Value = inNode.IsConditionSatisfied.ToString
                        paraSet.Add(inNode.ConditionParameter)
                    End If
                End If
            End If
        Next
        If paraSet.Count > 0 Then
            ' A CAD node that already holds any parameter refuses the import, and the dialog
            ' restricts CAD nodes to one selection.
            If oneOKNode.NodeType.IsCAD And oneOKNode.Parameters.Count > 0 Then
                KNMsgBox("NoParameterToImport")
                Exit Sub
            End If

            newParaForm = New frmSelectParameter
            newParaForm.Parameters = paraSet
            newParaForm.SingleSelection = oneOKNode.NodeType.IsCAD
            If DialogResult.OK = newParaForm.ShowDialog() Then
                If newParaForm.SelectedParameters.Count > 0 Then
                    For Each aPara In newParaForm.SelectedParameters
                        newPara = aPara.Clone
                        newPara.DefaultIDRef = Nothing
                        newPara.IsReadOnly = False
                        newPara.Name = aPara.TransferName
                        ' A selected parameter whose name already exists on the node is reported
                        ' and skipped; the others are added with their TransferName and with
                        ' Reference and Direction cleared, so they become plain values.
                        If oneOKNode.Parameters.GetByName(aPara.Name) Is Nothing Then
                            If aPara.ReferenceID = "" Then
                                newPara.Reference = ""
                                newPara.Direction = ""

                                If oneOKNode.NodeType.IsCAD Then
                                    oneOKNode.Parameters.UpdateCADParameter(newPara)
                                Else
                                    oneOKNode.Parameters.Add(newPara)
                                End If

                            Else
                                ' Finds the first upstream node whose copy of this ID is a
                                ' referencing parameter and takes the resolved value and unit from
                                ' it; if none is found the selection is silently dropped.
                                paras = GetReferringParameters(aPara)
                                If Not paras Is Nothing Then
                                    refPara = paras.Item(aPara.ID).GetReferredParameter(Nothing)
                                    newPara.Value = refPara.Value
                                    newPara.Unit = refPara.Unit
                                    newPara.Reference = ""
                                    newPara.Direction = ""

                                    If oneOKNode.NodeType.IsCAD Then
                                        oneOKNode.Parameters.UpdateCADParameter(newPara)
                                    Else
                                        oneOKNode.Parameters.Add(newPara)
                                    End If


                                End If
                            End If
                        Else
                            KNMsgBox("DuplicateParameterName", MsgBoxStyle.OkOnly, aPara.Name)
                        End If
                    Next

                    ' A new version is created whenever the user selected at least one parameter,
                    ' even if all of them were skipped as duplicates.
                    If Not m_designMap.TestMode Then
                        oneOKNode.CreateNewVersion(False, New ArrayList)
                        Revision = oneOKNode.LatestRevision
                    Else
                        m_designMap.NotifyNodeAppearanceChange(m_ID)
                    End If
                End If
            End If
            ' The form is closed and disposed whether or not the user confirmed.
            newParaForm.Close()
            newParaForm.Dispose()


        Else
            KNMsgBox("NoParameterToImport")
        End If

    End Sub

    ''' <summary>
    ''' Returns this node's parameters that have an empty value, are not transferred in from
    ''' upstream, and are absent from in_node; a Nothing in_node keeps every such parameter.
    ''' </summary>
    Friend Function GetParametersToMatch(ByVal in_node As KNNode) As KNParameters
        Dim aPara As KNParameter
        Dim paras As New KNParameters
        Dim thisNode As KNNode
        thisNode = KNNode
        For Each aPara In thisNode.Parameters
            If aPara.Value <> "" Then Continue For
            If IsParameterFromOtherNode(aPara) Then Continue For
            If in_node Is Nothing OrElse in_node.Parameters.Item(aPara.ID) Is Nothing Then
                paras.Add(aPara)
            End If
        Next

        Return paras

    End Function
    ''' <summary>
    ''' Scans every in-link, not only transfer links, and returns the whole parameter set of the
    ''' first upstream node whose parameter with this ID has a ReferenceID, or Nothing if none does.
    ''' </summary>
    Private Function GetReferringParameters(ByVal in_para As KNParameter) As KNParameters
        Dim p As KNParameter

        Dim n As KNDesignMapNode
        For Each l As KNLink In InLinks
            n = m_designMap.Nodes(l.FromNodeID)
            p = n.KNNode.Parameters.Item(in_para.ID)
            If Not p Is Nothing Then
                If p.ReferenceID <> "" Then
                    Return n.KNNode.Parameters
                End If
            End If

        Next

        Return Nothing

    End Function

    Public ReadOnly Property IsConditionSatisfied() As Boolean
        Get
            Return KNNode.IsConditionSatisfied
        End Get

    End Property

    ''' <summary>
    ''' Notifies the map only on an actual change of the flag.
    ''' </summary>
    Public Property IsImpacted() As Boolean
        Get
            Return m_impacted
        End Get
        Set(ByVal Value As Boolean)
            If m_impacted <> Value Then
                m_impacted = Value
                m_designMap.NotifyNodeAppearanceChange(ID)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores any change but notifies only when both the old and new reason are non-empty, e.g. ""
    ''' to "a" is stored silently while "a" to "b" triggers a refresh; Nothing and "" compare equal
    ''' here.
    ''' </summary>
    Public Property ImpactedReason() As String
        Get
            Return m_impactedReason
        End Get
        Set(ByVal Value As String)
            Dim oldV As String
            If m_impactedReason <> Value Then
                oldV = m_impactedReason
                m_impactedReason = Value
                If oldV <> "" And m_impactedReason <> "" Then

                    m_designMap.NotifyNodeAppearanceChange(ID)
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading this property can accept pending changes as a side effect. Groups and common
    ''' practices (not components or viewer-only types), and every node in test mode, accept any
    ''' newer revision and report False.
    ''' </summary>
    Public ReadOnly Property IsOutOfDate() As Boolean
        Get
            Dim aNode As KNNode
            Dim latestRevision As Long

            aNode = KNNode

            If aNode Is Nothing Then
                Return False
            ElseIf (Not aNode.NodeType Is Nothing AndAlso ((aNode.NodeType.IsGroup Or aNode.NodeType.IsCommonPractice) And Not aNode.NodeType.IsComponent And Not aNode.NodeType.IsForViewerOnly)) Or (Not DesignMap Is Nothing AndAlso DesignMap.TestMode) Then
                If m_revision < aNode.LatestRevision Then AcceptNodeChange()
                Return False
            Else
                ' With AutoUpdate the target is CurrentRevision for foreign nodes and
                ' LatestRevision for own ones; acceptance also needs a foreign owner or a legacy
                ' object, plus a committed last change. E.g. a foreign node pinned at 4 with
                ' current and latest 5 is moved to 5 and then reports False.
                If AutoUpdate Then
                    latestRevision = aNode.CurrentRevision
                    If aNode.OwnerID = m_designMap.ID Then latestRevision = aNode.LatestRevision
                    If (m_revision < latestRevision Or aNode.IsDefParamsUpToDate = False) And (aNode.OwnerID <> m_designMap.ID Or Not aNode.LegacyObject Is Nothing) AndAlso IsLastChangeCommited Then
                        AcceptNodeChange()
                    End If
                End If

                ' The result always compares with LatestRevision, so a foreign node whose newest
                ' revision is not yet committed still reports True; own nodes also report True
                ' while their default parameters are stale.
                Return (m_revision < aNode.LatestRevision) Or (aNode.IsDefParamsUpToDate = False And aNode.OwnerID = m_designMap.ID)
            End If
        End Get
    End Property

    ''' <summary>
    ''' True when the newest revision is also the committed current one, or when this map owns the
    ''' node; both operands of each Or are evaluated.
    ''' </summary>
    Public ReadOnly Property IsLastChangeCommited() As Boolean
        Get
            If KNNode Is Nothing Or m_designMap Is Nothing Then
                Return False
            Else
                Return KNNode.LatestRevision = KNNode.CurrentRevision Or KNNode.OwnerID = m_designMap.ID
            End If
        End Get
    End Property

    Public ReadOnly Property IsOutOfSync() As Boolean
        Get
            Return Not KNNode.IsLinkedObjectSynced
        End Get
    End Property

    Public Enum ReadOnlyReason
        Imported = 1
        Transferred = 2
        CheckedOut = 3
        NotOwner = 4
    End Enum

    ''' <summary>
    ''' Outside test mode a foreign-owned node makes every parameter NotOwner; for own nodes a
    ''' Direction of "IN" in any case means Imported, otherwise one supplied by an upstream transfer
    ''' link means Transferred. Test mode skips the ownership test. out_reason is left untouched
    ''' when False is returned.
    ''' </summary>
    Public Function IsParameterReadOnly(ByVal in_para As KNParameter, ByRef out_reason As ReadOnlyReason) As Boolean
        Dim isReadOnly As Boolean

        isReadOnly = False

        If (m_designMap.TestMode = False) Then
            If (KNNode.OwnerID = m_designMap.ID) Then

                ' try direction to see if the parameter is imported
                If (in_para.Direction Is Nothing Or (Not in_para.Direction Is Nothing AndAlso (UCase(in_para.Direction) <> "IN"))) Then

                    ' now check if the parameter is transfered form other node
                    If Me.IsParameterFromOtherNode(in_para) Then
                        isReadOnly = True
                        out_reason = ReadOnlyReason.Transferred
                    End If
                Else
                    isReadOnly = True
                    out_reason = ReadOnlyReason.Imported
                End If
            Else
                isReadOnly = True
                out_reason = ReadOnlyReason.NotOwner
            End If

        Else
            ' In the test mode, if a para is not and can not be owned by this Node in test mode then is is true.
            If (in_para.Direction Is Nothing = False AndAlso (UCase(in_para.Direction) = "IN")) Then
                isReadOnly = True
                out_reason = ReadOnlyReason.Imported
            ElseIf Me.IsParameterFromOtherNode(in_para) Then
                isReadOnly = True
                out_reason = ReadOnlyReason.Transferred
            End If

        End If

        Return isReadOnly

    End Function

    ''' <summary>
    ''' Returns False when detached and True when no document is affected; otherwise it is True only
    ''' if every affected document allows modification, and it stops at the first that does not.
    ''' </summary>
    Private Function CanModifyAffectedDocs(ByVal in_paraID As String) As Boolean
        Dim paraAffectedDocuments As ArrayList = New ArrayList
        Dim paraAffectedDocumentsCanModify As Boolean = True
        Dim aDocument As KNDocument
        If Me.m_designMap Is Nothing Then Return False
        m_designMap.GetAffectedDocument(in_paraID, paraAffectedDocuments)

        For Each aDocument In paraAffectedDocuments
            If paraAffectedDocumentsCanModify = False Then Exit For
            paraAffectedDocumentsCanModify = paraAffectedDocumentsCanModify And aDocument.CanModify
        Next


        Return paraAffectedDocumentsCanModify

    End Function

    ''' <summary>
    ''' Returns the first upstream node, via a TransferParameter in-link, that holds a parameter or
    ''' condition parameter with the same ID; for Nothing or no match it returns this node itself.
    ''' </summary>
    Public Function GetFromNodeForParameter(ByVal in_para As KNParameter) As KNDesignMapNode
        Dim inLinkList As KNDesignMapLinks
        Dim aLink As KNLink
        Dim toNode As KNDesignMapNode
        Dim paras As KNParameters
        Dim aPara As KNParameter
        If in_para Is Nothing Then
            Return Me
        End If

        inLinkList = InLinks
        For Each aLink In inLinkList
            If aLink.LinkType.TransferParameter Then
                toNode = m_designMap.Nodes(aLink.FromNodeID)
                If Not toNode Is Nothing Then
                    paras = toNode.KNNode.Parameters
                    For Each aPara In paras
                        If aPara.ID = in_para.ID Then
                            Return toNode
                        End If
                    Next
                    If Not toNode.KNNode.ConditionParameter Is Nothing Then
                        If toNode.KNNode.ConditionParameter.ID = in_para.ID Then
                            Return toNode
                        End If
                    End If
                End If
            End If
        Next

        Return Me
    End Function

    ''' <summary>
    ''' Same search as GetFromNodeForParameter but reports only whether an upstream transfer source
    ''' exists.
    ''' </summary>
    Public Function IsParameterFromOtherNode(ByVal in_para As KNParameter) As Boolean
        Dim inLinkList As KNDesignMapLinks
        Dim aLink As KNLink
        Dim toNode As KNDesignMapNode
        Dim paras As KNParameters
        Dim aPara As KNParameter
        If in_para Is Nothing Then
            Return False
        End If

        inLinkList = InLinks
        For Each aLink In inLinkList
            If aLink.LinkType.TransferParameter Then
                toNode = m_designMap.Nodes(aLink.FromNodeID)
                If Not toNode Is Nothing Then
                    paras = toNode.KNNode.Parameters
                    For Each aPara In paras
                        If aPara.ID = in_para.ID Then
                            Return True
                        End If
                    Next
                    If Not toNode.KNNode.ConditionParameter Is Nothing Then
                        If toNode.KNNode.ConditionParameter.ID = in_para.ID Then
                            Return True
                        End If
                    End If
                End If
            End If
        Next

        Return False


    End Function

    ''' <summary>
    ''' Native means present on this node by ID and not supplied by any upstream transfer link.
    ''' </summary>
    Public Function IsParameterNative(ByVal in_para As KNParameter) As Boolean
        Dim aPara As KNParameter

        If in_para Is Nothing Then Return False
        If IsParameterFromOtherNode(in_para) Then Return False

        For Each aPara In KNNode.Parameters
            If aPara.ID = in_para.ID Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' A parameter with both Reference and Direction set counts as transferred at once; otherwise
    ''' it counts only when a downstream node reached by a transfer link holds the same ID.
    ''' </summary>
    Public Function IsParameterTransfered(ByVal in_para As KNParameter) As Boolean
        If in_para Is Nothing Then
            Return False
        ElseIf in_para.Reference <> "" And in_para.Direction <> "" Then
            Return True
        End If

        Return IsParameterTransferedToOtherNode(in_para)

    End Function

    ''' <summary>
    ''' Despite its name, fromNode is the target of each outgoing TransferParameter link; a match is
    ''' any target holding a parameter with the same ID.
    ''' </summary>
    Private Function IsParameterTransferedToOtherNode(ByVal in_para As KNParameter) As Boolean
        Dim outLinkList As KNDesignMapLinks
        Dim aLink As KNLink
        Dim fromNode As KNDesignMapNode
        Dim paras As KNParameters
        Dim aPara As KNParameter

        If in_para Is Nothing Then
            Return False
        End If

        outLinkList = Me.OutLinks
        For Each aLink In outLinkList
            If aLink.LinkType.TransferParameter Then
                fromNode = m_designMap.Nodes(aLink.ToNodeID)
                If Not fromNode Is Nothing Then
                    paras = fromNode.KNNode.Parameters
                    For Each aPara In paras
                        If aPara.ID = in_para.ID Then
                            Return True
                        End If
                    Next
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Propagation, with excelOnly False, runs only when syncing with the linked object reports a
    ''' change; the function returns True in every case.
    ''' </summary>
    Public Function Sychronize() As Boolean
        Dim parameterChanges As ArrayList = New ArrayList
        Dim hasChange As Boolean

        hasChange = KNNode.SyncWithLinkedObject(parameterChanges)
        If hasChange Then
            PropagateChanges(KNNode.ActionAnswers)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Outside test mode only nodes owned by this map, components, or nodes owned by the project's
    ''' system map are updated; any other node returns silently without a message.
    ''' </summary>
    Public Sub Update(ByVal in_knNewNode As KNNode, Optional ByVal in_parseText As Boolean = True)
        Dim in_ans As ArrayList
        Dim aNode As KNNode
        Dim paraChanges As ArrayList = New ArrayList
        Dim needPropagate As Boolean
        aNode = KNNode
        If aNode Is Nothing Then
            KNMsgBox("NodeNotInDesignMap", ID)
            Exit Sub
        End If

        aNode.ResetDefaultParamsCheckMaps()
        If Not m_designMap.TestMode Then
            If aNode.OwnerID <> m_designMap.ID _
                AndAlso Not aNode.NodeType.IsComponent _
                AndAlso aNode.OwnerID <> m_designMap.Project.GetSystemMapID Then Exit Sub

            ' The propagation check is made before CreateNewVersion is called with the new node,
            ' comparing KNNode against in_knNewNode.
            needPropagate = CheckIfNeedPropagate(in_knNewNode)
            aNode.CreateNewVersion(in_knNewNode, m_designMap, paraChanges)
            Revision = aNode.LatestRevision
        Else
            ' In test mode the user may confirm parsed parameters against the old test text,
            ' except for nodes whose legacy object type class name is
            ' ApplicationLinker.ExcelLinker; both sides of And are evaluated.
            If in_parseText And aNode.NodeType.ParseText Then
                Dim needParaConfirm As Boolean = True

                If Not LegacyObject Is Nothing AndAlso Not LegacyObject.LegacyObjectType Is Nothing AndAlso LegacyObject.LegacyObjectType.ClassName = "ApplicationLinker.ExcelLinker" Then
                    needParaConfirm = False
                End If
                If needParaConfirm Then
                    With New frmConfirmParameter
                        .SetupForm(in_knNewNode.Parameters, m_testNode.DisplayText, in_knNewNode.DisplayText)
                        If .NeedConfirm Then
                            .ShowDialog()
                            in_knNewNode.Parameters = .GetConsolidatedParameters
                        End If
                    End With
                End If

            End If
            ' The test node is replaced by the supplied node, synced with its linked object and
            ' always propagated, because CheckIfNeedPropagate is not consulted in test mode.
            m_testNode = in_knNewNode
            m_testNode.SyncWithLinkedObject(paraChanges)
            m_designMap.NotifyNodeAppearanceChange(m_ID)
            needPropagate = True

        End If

        ' aNode was captured before the test node was replaced, so in test mode the answers come
        ' from the previous test node.
        in_ans = aNode.ActionAnswers
        If needPropagate Then
            PropagateChanges(in_ans)
        End If

    End Sub

    ''' <summary>
    ''' True in test mode and False for a Nothing node. Otherwise True when a parameter present in
    ''' both nodes changed name, value or unit and is either transferred downstream or has Direction
    ''' "out", e.g. a value going from 10 to 12 on an "out" parameter.
    ''' </summary>
    Private Function CheckIfNeedPropagate(ByVal in_newNode As KNNode) As Boolean
        Dim oldKNNode As KNNode
        Dim aPara As KNParameter
        Dim p As KNParameter
        Dim out As Boolean = False

        oldKNNode = KNNode
        If m_designMap.TestMode Then
            out = True
        ElseIf Not in_newNode Is Nothing Then
            For Each aPara In oldKNNode.Parameters
                p = in_newNode.Parameters.Item(aPara.ID)
                If Not p Is Nothing Then
                    If p.Name <> aPara.Name Or p.Value <> aPara.Value Or p.Unit <> aPara.Unit Then
                        If IsParameterTransferedToOtherNode(aPara) _
                            OrElse (Not aPara.Direction Is Nothing AndAlso aPara.Direction.ToLower = "out") Then

                            out = True
                            Exit For
                        End If
                    End If
                End If
            Next

            aPara = oldKNNode.ConditionParameter
            If Not aPara Is Nothing Then
                ' The condition parameter forces propagation whenever it is transferred
                ' downstream, whether or not it changed.
                out = out Or IsParameterTransferedToOtherNode(aPara)
            End If


            ' For node types that parse text, a changed display text alone is enough to propagate.
            If oldKNNode.DisplayText <> in_newNode.DisplayText AndAlso Not oldKNNode.NodeType Is Nothing AndAlso oldKNNode.NodeType.ParseText Then
                out = True
            End If
        End If

        Return out

    End Function

    ''' <summary>
    ''' The status change is versioned by KNNode.SetStatus with this map as context; afterwards the
    ''' node is pinned to the latest revision.
    ''' </summary>
    Public Sub SetStaus(ByVal in_status As KNStatus)
        Dim aNode As KNNode
        aNode = KNNode
        aNode.SetStatus(in_status, m_designMap)
        Revision = aNode.LatestRevision

    End Sub

    ''' <summary>
    ''' Nothing happens for Nothing or for the type the node already has; otherwise default
    ''' parameters are synced to the new type before versioning.
    ''' </summary>
    Public Sub SetNodeType(ByVal in_type As KNNodeType)
        Dim aNode As KNNode
        aNode = KNNode
        If Not in_type Is Nothing AndAlso in_type.ID <> aNode.NodeType.ID Then
            aNode.NodeType = in_type
            aNode.SyncDefParamsOnBlockTypeChanged()
            aNode.CreateNewVersion(False, New ArrayList)
            Revision = aNode.LatestRevision
        End If

    End Sub
    ''' <summary>
    ''' Has no effect in test mode; a new version is created only when LegacyObject reads back
    ''' Nothing after the assignment.
    ''' </summary>
    Public Sub BreakLinkToLegacyObject()
        Dim aNode As KNNode

        If Not m_designMap.TestMode Then
            aNode = KNNode
            If Not aNode.LegacyObject Is Nothing Then
                aNode.LegacyObject = Nothing

                If aNode.LegacyObject Is Nothing Then
                    aNode.CreateNewVersion(False, New ArrayList)
                    Revision = aNode.LatestRevision

                End If

            End If

        End If
    End Sub
    ''' <summary>
    ''' Exits in test mode or when the object or its document is missing. A node already linked
    ''' elsewhere asks before relinking when the incoming parameters do not cover all existing ones
    ''' or the document differs; declining breaks the incoming object's link instead.
    ''' </summary>
    Public Sub LinkLegacyObject(ByVal in_legacyObject As KNLegacyObject, ByVal in_name As String, ByVal in_displayText As String, ByVal in_rtf As String, ByVal in_paras As KNParameters, Optional ByVal in_silent As Boolean = False)
        Dim aNode As KNNode
        Dim b As Boolean = False

        If m_designMap.TestMode Or in_legacyObject Is Nothing OrElse in_legacyObject.Document Is Nothing Then Exit Sub

        aNode = KNNode
        If Not aNode.LegacyObject Is Nothing AndAlso ((Not ParamentersIncludedIn(aNode.Parameters, in_paras)) Or in_legacyObject.Document.ID <> aNode.LegacyObject.Document.ID) Then
            If in_silent OrElse KNMsgBox("AskForBreakLink", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Records whether the short name was just the old object's reference, so it may be
                ' replaced by in_name below.
                b = aNode.ShortText = aNode.LegacyObject.Reference
                aNode.LegacyObject = Nothing
            Else
                in_legacyObject.BreakLink(Nothing)
                Exit Sub
            End If

        End If

        ' Parameters, text and rtf are overwritten unconditionally; a new version is created only
        ' when a different legacy object is attached, so relinking the same object updates content
        ' without versioning here.
        aNode.Parameters = in_paras
        aNode.DisplayText = in_displayText
        If in_name <> "" And (aNode.ShortText = "" Or b) Then
            aNode.ShortText = in_name
        End If


        aNode.Rtf = in_rtf

        If aNode.LegacyObject Is in_legacyObject = False Then
            aNode.LegacyObject = in_legacyObject
            aNode.CreateNewVersion(False, New ArrayList)
            Revision = aNode.LatestRevision
        End If


    End Sub

    ''' <summary>
    ''' True only when every ID in in_set1 appears in in_set2, e.g. {a,b} in {a,b,c} is True and
    ''' {a,d} is False; Nothing or empty on either side gives False.
    ''' </summary>
    Private Function ParamentersIncludedIn(ByVal in_set1 As KNParameters, ByVal in_set2 As KNParameters) As Boolean
        Dim aPara As KNParameter
        Dim allAreIncluded As Boolean = True
        If in_set2 Is Nothing OrElse in_set2.Count = 0 Then Return False
        If in_set1 Is Nothing OrElse in_set1.Count = 0 Then Return False
        For Each aPara In in_set1
            If in_set2.Has(aPara.ID) = False Then
                allAreIncluded = False
            End If
        Next

        Return allAreIncluded
    End Function


    ''' <summary>
    ''' A new node starts detached, with no display property and InsertTime unset until DesignMap is
    ''' assigned.
    ''' </summary>
    Public Sub New(ByVal in_nodeID As String, ByVal in_revision As Long)
        m_ID = in_nodeID
        m_revision = in_revision
    End Sub


    ''' <summary>
    ''' Ownership changes on the server first; local OwnerID and the cache notification follow only
    ''' on success, and no new version or revision change is made.
    ''' </summary>
    Public Sub TransferOwner(ByVal in_newOwnerID As String)
        If m_designMap.TestMode Then
            KNMsgBox("NotSupportedInTestMode")
            Exit Sub
        End If

        If CanTransferOwner(in_newOwnerID) Then
            If g_client.TransferOwner(ID, KNNode.OwnerID, in_newOwnerID) Then
                KNNode.OwnerID = in_newOwnerID
                g_nodeCache.NotifyNodeUpdate(ID)
            End If
        Else
            KNMsgBox("strCannotTransferOwner")
        End If
    End Sub


    ''' <summary>
    ''' Collects documents touched by every parameter that differs from in_clonedNode, plus the
    ''' linked document when the parsed display text changed on an own node with a non-logical
    ''' document. ExcelLinker documents always qualify, WordLinker ones only when excelOnly is
    ''' False.
    ''' </summary>
    Friend Function CanCheckOutAllAffected(ByVal in_clonedNode As KNNode, ByVal excelOnly As Boolean) As Boolean
        Dim aNode As KNNode = KNNode
        Dim aPara As KNParameter
        Dim affectedDocs As New ArrayList
        Dim changedParas As ArrayList
        Dim checkOutDialog As frmAffectedDocs
        Dim canCheckout As Boolean = True

        changedParas = aNode.GetChangedParameters(in_clonedNode)
        For Each aPara In changedParas
            DesignMap.GetAffectedDocument(aPara.ID, affectedDocs)
        Next

        If aNode.DisplayText <> in_clonedNode.DisplayText _
            AndAlso aNode.NodeType.ParseText _
            AndAlso Not aNode.LegacyObject Is Nothing _
            AndAlso Not aNode.LegacyObject.Document Is Nothing _
            AndAlso aNode.OwnerID = DesignMap.ID _
            AndAlso Not aNode.LegacyObject.Document.IsLogical() Then

            If aNode.LegacyObject.LegacyObjectType.ClassName = "ApplicationLinker.ExcelLinker" _
                OrElse (Not excelOnly AndAlso aNode.LegacyObject.LegacyObjectType.ClassName = "ApplicationLinker.WordLinker") Then
                affectedDocs.Add(aNode.LegacyObject.Document)
            End If
        End If

        checkOutDialog = New frmAffectedDocs
        checkOutDialog.Docs = affectedDocs
        ' Returns False only when the dialog was shown and the user cancelled it.
        If checkOutDialog.NeedShowUp Then
            checkOutDialog.ShowDialog()
            canCheckout = Not checkOutDialog.Canceled
        End If
        checkOutDialog.Dispose()

        Return canCheckout

    End Function

    ''' <summary>
    ''' Transfer requires this map as current owner, a different target, a connected client, no test
    ''' mode, and no parameter that is transferred in or missing from the node; all Or operands are
    ''' evaluated.
    ''' </summary>
    Public Function CanTransferOwner(ByVal in_newOwnerID As String) As Boolean
        Dim canTransfer As Boolean = True
        Dim aPara As KNParameter

        If KNNode.OwnerID <> m_designMap.ID Or in_newOwnerID = m_designMap.ID Or Not g_client.IsConnected Then
            canTransfer = False
        ElseIf m_designMap.TestMode Then
            canTransfer = False
        Else
            For Each aPara In KNNode.Parameters
                If Not Me.IsParameterNative(aPara) Then
                    canTransfer = False
                    Exit For
                End If
            Next

        End If

        Return canTransfer

    End Function
    ''' <summary>
    ''' Here isRef is True whenever a parameter with this ID existed before, unlike AssignParameter,
    ''' and all affected documents gather in the caller's out_affectedDocs.
    ''' </summary>
    Public Sub ReplaceParameter(ByVal in_paraID As String, ByVal in_newPara As KNParameter, ByVal out_affectedDocs As ArrayList)
        Dim in_knNewNode As KNNode
        Dim isRef As Boolean = False

        in_knNewNode = KNNode
        If in_knNewNode Is Nothing Then
            Call KNMsgBox("NodeNotInDesignMap", ID)
            Exit Sub
        End If

        Dim oldPara As KNParameter
        oldPara = in_knNewNode.Parameters.Item(in_paraID)
        If Not oldPara Is Nothing Then
            isRef = True
        End If

        in_knNewNode.ReplaceParameter(in_paraID, in_newPara)
        If Not m_designMap.TestMode Then
            in_knNewNode.CreateNewVersion(isRef, out_affectedDocs)
            ' KNNode is resolved again rather than reusing in_knNewNode.
            Revision = KNNode.LatestRevision
        Else
            m_designMap.NotifyNodeAppearanceChange(m_ID)
        End If

        ' Propagate parameter change to linked nodes
        On Error Resume Next
        Dim aLink As KNLink
        Dim tNode As KNDesignMapNode
        ' Each downstream TransferParameter target that holds the same ID receives the same
        ' replacement recursively. Under On Error Resume Next a runtime error moves on to the
        ' following statement instead of stopping the walk.
        For Each aLink In OutLinks
            If aLink.LinkType.TransferParameter Then
                tNode = m_designMap.Nodes(aLink.ToNodeID)
                If Not tNode Is Nothing And tNode.KNNode.Parameters.Has(in_paraID) Then
                    tNode.ReplaceParameter(in_paraID, in_newPara, out_affectedDocs)
                End If
            End If
        Next

    End Sub
#Region "Criticality Analysis"
    ''' <summary>
    ''' The target is put in the visited list up front; with in_excludeReverseLink it is also passed
    ''' as the first node of the reversed path. The path search itself is done by the map's node
    ''' collection.
    ''' </summary>
    Public Function OnLinkedPathOf(ByVal in_node As KNDesignMapNode, Optional ByVal in_excludeReverseLink As Boolean = False) As Boolean
        Dim onPathNodes As New SortedList
        Dim reversedPathFirstNode As KNDesignMapNode = Nothing
        onPathNodes.Add(in_node.ID, in_node)
        If in_excludeReverseLink Then
            reversedPathFirstNode = in_node
        End If

        Return m_designMap.Nodes.IsNodeOnLinkedPath(Me, in_node, onPathNodes, reversedPathFirstNode)

    End Function

#End Region

    ''' <summary>
    ''' Split inserts a new node in front of this one: it must be owned by this map and not in test
    ''' mode, then gets the same type, texts, status, parameter objects, condition, legacy object
    ''' and owner, and is versioned.
    ''' </summary>
    Public Function Split() As KNDesignMapNode
        Dim newDMNode As KNDesignMapNode
        Dim newNode As KNNode
        Dim oldNode As KNNode
        Dim paras As KNParameters
        Dim aPara As KNParameter
        Dim newLink As KNLink
        Dim inLinkList As KNDesignMapLinks
        oldNode = KNNode
        If oldNode.OwnerID <> m_designMap.ID Then
            KNMsgBox("ReadOnlyNode")
            Return Nothing
        End If

        If m_designMap.TestMode Then
            KNMsgBox("NotSupportedInTestMode")
            Return Nothing
        End If

        newDMNode = m_designMap.Nodes(m_designMap.Nodes.Add(oldNode.NodeType, True))
        newNode = newDMNode.KNNode
        newNode.NodeType = oldNode.NodeType
        newNode.DisplayText = oldNode.DisplayText
        newNode.ShortText = oldNode.ShortText
        newNode.Status = oldNode.Status
        paras = oldNode.Parameters
        For Each aPara In paras
            newNode.Parameters.Add(aPara)
        Next
        newNode.Condition = oldNode.Condition

        newNode.LegacyObject = oldNode.LegacyObject
        newNode.OwnerID = oldNode.OwnerID
        newNode.CreateNewVersion(False, New ArrayList)
        newDMNode.Revision = newNode.LatestRevision

        newLink = New KNLink
        newLink.FromNodeID = newDMNode.ID
        newLink.ToNodeID = oldNode.ID
        ' Link from the new node to this one, using the link type stored under the key Decompose.
        newLink.LinkType = g_linkTypes.Item("Decompose")
        m_designMap.Links.Add(newLink, False, False)
        ' Iterates a copy because the loop removes from InLinks; the new node's own link is
        ' skipped in case it appears in the cached list.
        inLinkList = InLinks.Clone()
        For Each newLink In inLinkList
            If newLink.FromNodeID <> newDMNode.ID Then
                ' Each moved link is updated in both the cached lists and the map's collection so
                ' the caches stay consistent without a rebuild.
                InLinks.RemoveReference(newLink)
                m_designMap.Links.RemoveReference(newLink)
                newLink.ToNodeID = newDMNode.ID
                m_designMap.Links.AddReference(newLink)
                newDMNode.InLinks.AddReference(newLink)
            End If
        Next

        ' The original then loses its references and legacy object, since the new node has taken
        ' them over.
        With Me.KNNode
            For Each aPara In .Parameters
                aPara.Reference = ""
            Next
            .SetLegacyObjectSilently(Nothing)
            .CreateNewVersion(False, New ArrayList)
            Revision = .LatestRevision

        End With


        Return newDMNode
    End Function

    ''' <summary>
    ''' Finds the history entry whose CurrentRevision equals the pinned revision; a node pinned at 0
    ''' with no match falls back to the last entry of the history list.
    ''' </summary>
    Public Function RejectNode(ByRef paramMap As ArrayList) As KNDesignMapNode
        Dim deletedNode As KNNode = Nothing
        Dim clonedDMNode As KNDesignMapNode
        Dim dupNode As KNNode
        Dim aNode As KNNode
        Dim newList As ArrayList


        If m_designMap.TestMode Then
            KNMsgBox("NotSupportedInTestMode")
            Return Nothing
        End If

        newList = KNNode.GetHistory()
        If newList Is Nothing Then
            Return Nothing
        End If
        For Each aNode In newList
            If aNode.CurrentRevision = m_revision Then
                deletedNode = aNode
                Exit For
            End If
        Next

        If deletedNode Is Nothing AndAlso m_revision = 0 Then
            If Not newList Is Nothing AndAlso 0 < newList.Count Then
                deletedNode = newList.Item(newList.Count - 1)
            End If

        End If

        If deletedNode Is Nothing Then
            Return Nothing
        End If


        ' A foreign node is replaced by a clone of that revision: paramMap receives the parameter
        ' ID mapping, links are rewired to the clone, this node is removed from the map and the
        ' clone is returned. An own node just loses its legacy link.
        If KNNode.OwnerID <> m_designMap.ID Then
            Dim cMap As ArrayList
            Dim aLink As KNLink
            cMap = New ArrayList
            dupNode = m_designMap.CloneNode(deletedNode, cMap, New Hashtable, New KNParameters, False, False)
            paramMap = cMap
            If dupNode Is Nothing Then
                Return Nothing
            End If

            clonedDMNode = m_designMap.Nodes.Item(dupNode.ID)

            For Each aLink In InLinks
                aLink.ToNodeID = clonedDMNode.ID
            Next
            For Each aLink In OutLinks
                If aLink.LinkType.TransferParameter Then
                    'reset reference ID if the parameter is tranfered
                    Dim pmap As KNIDMap
                    For Each pmap In cMap
                        ' For each mapped pair, the downstream target's parameter with the
                        ' original ID is replaced by the clone's mapped parameter so transfers
                        ' keep working.
                        m_designMap.Nodes.Item(aLink.ToNodeID).ReplaceParameter(pmap.ID, clonedDMNode.KNNode.Parameters.Item(pmap.MappedID), New ArrayList)
                    Next
                End If
                aLink.FromNodeID = clonedDMNode.ID
            Next

            m_designMap.Nodes.Remove(Me)

            Return clonedDMNode
        Else
            BreakLinkToLegacyObject()
            Return Me
        End If
    End Function

    ''' <summary>
    ''' Every in-link is scanned, not only transfer links. An own parameter is rewritten when an
    ''' upstream parameter with its ID differs in name, or its referred parameter differs in value
    ''' or unit; the rewrite keeps this parameter's direction, ID and reference.
    ''' </summary>
    Friend Function UpdateFromTransferedParamters(ByVal in_eventAnswers As ArrayList, ByVal out_affectedDocuments As ArrayList) As Boolean
        Dim fromnode As KNNode
        Dim fromparas, thisparas As KNParameters
        Dim fromPara, thisPara, newPara, tPara As KNParameter
        Dim alink As KNLink
        Dim thisNode As KNNode
        Dim succeeded As Boolean, hasImpact As Boolean
        thisNode = KNNode
        succeeded = False

        hasImpact = False
        For Each alink In InLinks
            fromnode = m_designMap.Nodes(alink.FromNodeID).KNNode
            fromparas = fromnode.Parameters
            thisparas = thisNode.Parameters
            For Each thisPara In thisparas
                For Each fromPara In fromparas
                    tPara = fromPara.GetReferredParameter(Nothing)
                    If Not tPara Is Nothing AndAlso (thisPara.ID = fromPara.ID And (thisPara.Name <> fromPara.Name Or thisPara.Value <> tPara.Value Or thisPara.Unit <> tPara.Unit)) Then
                        newPara = New KNParameter

                        newPara.Direction = thisPara.Direction
                        newPara.Name = fromPara.Name
                        newPara.ID = thisPara.ID
                        If thisNode.RenameParameterForTransfer(m_designMap, newPara) Then
                            newPara.Name = newPara.TransferName
                        End If
                        newPara.Reference = thisPara.Reference
                        ' When both units are set but differ: same category converts the value
                        ' into this node's unit (e.g. upstream metres into local millimetres,
                        ' formatted #.####); otherwise an unreferenced parameter takes the
                        ' upstream unit and value, and a referenced one keeps its unit, gets an
                        ' empty value and a warning.
                        If thisPara.Unit <> tPara.Unit And thisPara.Unit <> "" Then
                            If g_units.GetUnitCatergory(thisPara.Unit) = g_units.GetUnitCatergory(tPara.Unit) Then
                                newPara.Unit = thisPara.Unit
                                newPara.Value = g_units.Convert(tPara.Value, tPara.Unit, thisPara.Unit, "#.####")
                            Else
                                If thisPara.Reference = "" Then
                                    newPara.Unit = tPara.Unit
                                    newPara.Value = tPara.Value
                                Else
                                    newPara.Unit = thisPara.Unit
                                    newPara.Value = ""
                                    KNMsgBox("ParameterUnitMismatch", newPara.Name)
                                End If
                            End If

                        Else
                            newPara.Unit = tPara.Unit
                            newPara.Value = tPara.Value
                        End If
                        ' Mod OR Partially out para transfer, however, only the partial of the affected node is being updated.
                        ' The rest will be removed. 
                        succeeded = succeeded OrElse (Not newPara.Direction Is Nothing AndAlso newPara.Direction.ToLower = "out") _
                                    OrElse IsReferringOut(newPara, thisparas)
                        thisparas.Update(thisPara, newPara)
                        hasImpact = True
                        Exit For
                    End If
                Next
            Next
            ' The upstream condition parameter gets its Value set to the condition's state; if
            ' this node holds that ID with a different value or name, it is replaced by the
            ' upstream object itself.
            thisPara = fromnode.ConditionParameter
            If Not thisPara Is Nothing Then
                thisPara.Value = CType(fromnode.IsConditionSatisfied, String)
                fromPara = thisparas.Item(thisPara.ID)
                If Not fromPara Is Nothing AndAlso (fromPara.Value <> thisPara.Value Or fromPara.Name <> thisPara.Name) Then
                    thisparas.Update(fromPara, thisPara)
                    hasImpact = True
                End If
            End If
        Next
        ' Answers are attached and a version created only when something changed; the return value
        ' reports whether any parameter was updated.
        If hasImpact Then
            thisNode.ActionAnswers = in_eventAnswers
            If Not m_designMap.TestMode Then
                thisNode.CreateNewVersion(succeeded, out_affectedDocuments)
                Revision = thisNode.LatestRevision
            Else
                m_testNode.SyncWithLinkedObject(out_affectedDocuments)
                m_designMap.NotifyNodeAppearanceChange(m_ID)
            End If

        End If

        Return hasImpact


    End Function

    ''' <summary>
    ''' Needs a test node, as it calls m_testNode directly.
    ''' </summary>
    Public Sub SyncTestNodeWithLinkedObj(ByVal affectedDocs As ArrayList)
        m_testNode.SyncWithLinkedObject(affectedDocs)
        m_designMap.NotifyNodeAppearanceChange(m_ID)
    End Sub
    ''' <summary>
    ''' True when any parameter in in_paras refers to in_para's ID and has Direction "out" in any
    ''' case.
    ''' </summary>
    Private Function IsReferringOut(ByVal in_para As KNParameter, ByVal in_paras As KNParameters)
        Dim aPara As KNParameter
        For Each aPara In in_paras
            If aPara.ReferenceID = in_para.ID Then
                If Not aPara.Direction Is Nothing AndAlso aPara.Direction.ToLower = "out" Then
                    Return True
                End If

            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' Only nodes owned by this map remove parameters. Candidates are this node's parameters whose
    ''' ID is in in_knownParas or equals the upstream node's condition parameter ID.
    ''' </summary>
    Friend Sub RemoveTransferedParameter(ByVal in_fromNode As KNDesignMapNode, ByVal in_knownParas As KNParameters)
        Dim newNode As KNNode
        Dim tParas As New ArrayList
        Dim newPara, aPara, tp As KNParameter
        Dim aLink As KNLink
        Dim needSync As Boolean
        Dim hasReference As Boolean = False

        newNode = KNNode
        If Not newNode Is Nothing AndAlso newNode.OwnerID <> m_designMap.ID Then
            Exit Sub
        End If

        Dim ctName As String = ""
        Dim tNode As KNNode = in_fromNode.KNNode
        If Not in_fromNode Is Nothing AndAlso Not tNode Is Nothing AndAlso tNode.ConditionParameter Is Nothing = False Then
            ctName = in_fromNode.KNNode.ConditionParameter.ID
        End If

        For Each newPara In in_knownParas
            For Each aPara In newNode.Parameters
                If aPara.ID = newPara.ID Or aPara.ID = ctName Then
                    tParas.Add(aPara)
                End If
            Next

        Next

        For Each aPara In tParas
            ' A parameter still supplied by another upstream transfer link is kept; removed ones
            ' leave their dependents with an empty value and the removed parameter's unit.
            If Not IsParameterFromOtherNode(aPara, in_fromNode) Then
                newNode.Parameters.Remove(aPara)
                For Each tp In newNode.Parameters
                    If tp.ReferenceID = aPara.ID Then
                        tp.Value = ""
                        tp.Unit = aPara.Unit
                        If tp.Reference <> "" Then
                            hasReference = True
                        End If
                    End If
                Next
                needSync = True

            End If
        Next

        If needSync Then
            If Not m_designMap.TestMode Then
                newNode.ActionAnswers = New ArrayList
                newNode.CreateNewVersion(hasReference, New ArrayList)
                Revision = newNode.LatestRevision
            Else
                m_designMap.NotifyNodeAppearanceChange(m_ID)
            End If


            ' The removal cascades through every outgoing link, not only transfer links, with this
            ' node passed as the new source.
            For Each aLink In OutLinks
                m_designMap.Nodes.Item(aLink.ToNodeID).RemoveTransferedParameter(Me, in_knownParas)
            Next
        End If


    End Sub

    ''' <summary>
    ''' Unlike the public overload, ignores links from in_fromNode and does not look at condition
    ''' parameters.
    ''' </summary>
    Private Function IsParameterFromOtherNode(ByVal in_para As KNParameter, ByVal in_fromNode As KNDesignMapNode) As Boolean
        Dim alink As KNLink
        For Each alink In InLinks
            If alink.LinkType.TransferParameter Then
                If alink.FromNodeID <> in_fromNode.ID AndAlso m_designMap.Nodes.Item(alink.FromNodeID).KNNode.Parameters.Has(in_para.ID) Then
                    Return True

                End If
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Depth-first walk: a clone is added before recursing, so the ID check ends cycles. It follows
    ''' CriticalPath out-links with AffectAsDirection forward and in-links without it backward;
    ''' errors skip to the next statement.
    ''' </summary>
    Public Sub Affected(ByVal inout_affectedNodes As KNDesignMapNodes, ByVal inout_affectedLinks As KNDesignMapLinks)
        Dim aLink As KNLink
        On Error Resume Next
        If inout_affectedNodes(ID) Is Nothing Then
            inout_affectedNodes.Add(Clone)
            For Each aLink In OutLinks
                If aLink.LinkType.CriticalPath Then
                    If aLink.LinkType.AffectAsDirection Then
                        inout_affectedLinks.AddReference(aLink.Clone)
                        m_designMap.Nodes(aLink.ToNodeID).Affected(inout_affectedNodes, inout_affectedLinks)
                    End If
                End If

            Next

            For Each aLink In InLinks
                If aLink.LinkType.CriticalPath Then
                    If Not aLink.LinkType.AffectAsDirection Then
                        inout_affectedLinks.AddReference(aLink.Clone)
                        m_designMap.Nodes(aLink.FromNodeID).Affected(inout_affectedNodes, inout_affectedLinks)
                    End If
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Mirror of Affected: out-links without AffectAsDirection and in-links with it, so it collects
    ''' the nodes that feed into this one.
    ''' </summary>
    Public Sub Affecting(ByVal inout_affectingNodes As KNDesignMapNodes, ByVal inout_affectingLinks As KNDesignMapLinks)
        Dim aLink As KNLink
        On Error Resume Next
        If inout_affectingNodes(ID) Is Nothing Then
            inout_affectingNodes.Add(Clone)
            For Each aLink In OutLinks
                If aLink.LinkType.CriticalPath Then
                    If Not aLink.LinkType.AffectAsDirection Then
                        inout_affectingLinks.AddReference(aLink.Clone)
                        m_designMap.Nodes(aLink.ToNodeID).Affecting(inout_affectingNodes, inout_affectingLinks)
                    End If
                End If

            Next

            For Each aLink In InLinks
                If aLink.LinkType.CriticalPath Then
                    If aLink.LinkType.AffectAsDirection Then
                        inout_affectingLinks.AddReference(aLink.Clone)
                        m_designMap.Nodes(aLink.FromNodeID).Affecting(inout_affectingNodes, inout_affectingLinks)
                    End If

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' This node is added first, then every CriticalPath in-link leads to an upstream Affecting
    ''' walk and every out-link to a downstream Affected walk. Both walks share one set, so a node
    ''' collected by the upstream walk is not expanded again downstream.
    ''' </summary>
    Public Sub Critical(ByVal inout_allNode As KNDesignMapNodes, ByVal inout_allLinks As KNDesignMapLinks)
        Dim aLink As KNLink
        On Error Resume Next
        If inout_allNode(ID) Is Nothing Then
            inout_allNode.Add(Clone)
            For Each aLink In InLinks
                If aLink.LinkType.CriticalPath Then
                    inout_allLinks.AddReference(aLink.Clone)
                    m_designMap.Nodes(aLink.FromNodeID).Affecting(inout_allNode, inout_allLinks)
                End If

            Next

            For Each aLink In OutLinks
                If aLink.LinkType.CriticalPath Then
                    inout_allLinks.AddReference(aLink.Clone)
                    m_designMap.Nodes(aLink.ToNodeID).Affected(inout_allNode, inout_allLinks)
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' The map fills propagatedNodes and affectedDocuments; each document's bound nodes are then
    ''' refreshed once per call, and this node may be refreshed again each time it is met.
    ''' </summary>
    Private Sub PropagateChanges(ByVal in_ans As ArrayList, Optional ByVal excelOnly As Boolean = False)
        Dim aNode As KNNode
        Dim aDoc As KNDocument
        Dim propagatedNodes As New ArrayList
        Dim affectedDocuments As New ArrayList
        Dim aLO As KNLegacyObject
        m_designMap.PropagateChanges(Me, in_ans, propagatedNodes, affectedDocuments, excelOnly)

        For Each aDoc In affectedDocuments
            If Not m_designMap.TestMode Then
                Startup.g_status.Status = String.Format(GetLocalizedString("statusCheching"), aDoc.Name)
                For Each aLO In aDoc.GetLegacyObjects
                    Dim l As Integer
                    Dim kNodes() As KNNode

                    ' Get Nodes by LO and then call UpdateFromLegacyObject to have the 
                    ' node updated from legacyobject and the change of the node will be logged into 
                    ' the database. 

                    kNodes = aLO.GetLinkedNodes
                    For l = 0 To UBound(kNodes)
                        If Not kNodes(l) Is Nothing Then
                            Dim inBindToNodeSet As Boolean

                            inBindToNodeSet = InNodes(kNodes(l).ID, propagatedNodes)

                            If Not inBindToNodeSet Or kNodes(l).ID = ID Then

                                ' The node is fetched from the cache by ID rather than used as
                                ' returned by the legacy object, and is refreshed with the same
                                ' answers.
                                aNode = g_nodeCache.GetNode(kNodes(l).ID, False, False)
                                aNode.UpdateFromLegacyObject(in_ans)
                                If Not inBindToNodeSet Then
                                    propagatedNodes.Add(aNode)
                                End If
                            End If
                        End If
                    Next
                Next
            Else
                ' Bind legacyObjects from linked Nodes in Test Mode
                Dim dmNode As KNDesignMapNode
                ' Test mode scans all map nodes whose legacy object belongs to the same document,
                ' applies the test update, then accepts the change so the test node is repinned.
                For Each dmNode In m_designMap.Nodes
                    Dim dmLO As KNLegacyObject
                    Dim isInNodes As Boolean
                    dmLO = dmNode.KNNode.LegacyObject
                    isInNodes = InNodes(dmNode.ID, propagatedNodes)
                    If (Not isInNodes Or dmNode.ID = ID) AndAlso Not dmLO Is Nothing AndAlso dmLO.Document.ID = aDoc.ID Then

                        aNode = dmNode.KNNode
                        aNode.TestUpdateFromLegacyObject(in_ans)
                        If m_designMap.TestMode Then dmNode.AcceptNodeChange()
                        If Not isInNodes Then
                            propagatedNodes.Add(aNode)
                        End If

                    End If
                Next

            End If

        Next
        ' Clears the status text set while documents were checked.
        Startup.g_status.Status = ""
    End Sub
    ''' <summary>
    ''' Linear scan by ID over KNNode entries.
    ''' </summary>
    Private Function InNodes(ByVal in_id As String, ByVal in_nodes As ArrayList) As Boolean
        Dim aNode As KNNode
        For Each aNode In in_nodes
            If in_id = aNode.ID Then
                Return True
            End If
        Next
        Return False


    End Function

    ''' <summary>
    ''' The node type must be in the filter. Sections are combined strictly left to right, so A Or B
    ''' And C means (A Or B) And C; an unknown MajorOperator leaves the result unchanged, and no
    ''' sections yield True.
    ''' </summary>
    Public Function IsFilterSatisfied(ByVal in_filter As KNCustomziedFilter) As Boolean
        Dim aNode As KNNode
        Dim secs As KNConditionSection
        Dim out As Boolean = True
        Dim sectionCount As Integer
        aNode = KNNode
        sectionCount = 0
        If Not in_filter.NodeTypes.Contains(aNode.NodeType) Then
            Return False
        End If

        For Each secs In in_filter.BlockSearchSettings
            If sectionCount = 0 Then
                ' The First Section
                out = IsSectionSatisfied(aNode, secs)
            Else
                ' Subsequent Sections
                Select Case secs.MajorOperator
                    Case "And"
                        out = out And IsSectionSatisfied(aNode, secs)
                    Case "Or"
                        out = out Or IsSectionSatisfied(aNode, secs)
                    Case Else
                        ' should not be here.
                End Select
            End If
            sectionCount = sectionCount + 1
        Next

        Return out

    End Function

    ''' <summary>
    ''' "name" tests ShortText and "content" tests DisplayText; any other Operand1 is a
    ''' case-insensitive substring of parameter names, with stars removed only when the first star
    ''' is not leading, e.g. "len*" matches Length while "*len" is searched with its star. Matches
    ''' are ORed; none gives False.
    ''' </summary>
    Private Function IsSectionSatisfied(ByVal in_node As KNNode, ByVal in_section As KNConditionSection) As Boolean
        Dim aPara As KNParameter
        Dim out As Boolean = False
        Dim targetName As String
        Select Case in_section.Operand1.ToLower
            Case "name"
                out = IsSectionSatisfied(in_node.ShortText, in_section)
            Case "content"
                out = IsSectionSatisfied(in_node.DisplayText, in_section)
            Case Else
                If in_section.Operand1.ToLower.IndexOf("*") > 0 Then
                    targetName = in_section.Operand1.ToLower.Replace("*", "")
                Else
                    targetName = in_section.Operand1

                End If
                For Each aPara In in_node.Parameters
                    If aPara.Name.ToLower.IndexOf(targetName.ToLower) >= 0 Then
                        out = out Or IsSectionSatisfied(aPara.Value, in_section)
                    End If
                Next
        End Select
        Return out

    End Function

    ''' <summary>
    ''' Dates are tried before numbers, so "9" &lt; "12" compares numerically and is True. Values
    ''' that are not both dates or both numbers pass every comparison, as does an unknown operator;
    ''' Contains is a case-sensitive substring test.
    ''' </summary>
    Private Function IsSectionSatisfied(ByVal in_op1 As String, ByVal in_section As KNConditionSection) As Boolean
        Dim out As Boolean
        Select Case in_section.MinorOperator
            Case "<"
                If IsDate(in_op1) And IsDate(in_section.Operand2) Then
                    out = CType(in_op1, Date) < CType(in_section.Operand2, Date)
                ElseIf IsNumeric(in_op1) And IsNumeric(in_section.Operand2) Then
                    out = CType(in_op1, Double) < CType(in_section.Operand2, Double)
                Else
                    out = True
                End If
            Case ">"
                If IsDate(in_op1) And IsDate(in_section.Operand2) Then
                    out = CType(in_op1, Date) > CType(in_section.Operand2, Date)
                ElseIf IsNumeric(in_op1) And IsNumeric(in_section.Operand2) Then
                    out = CType(in_op1, Double) > CType(in_section.Operand2, Double)
                Else
                    out = True
                End If

            Case "="
                If IsDate(in_op1) And IsDate(in_section.Operand2) Then
                    out = CType(in_op1, Date) = CType(in_section.Operand2, Date)
                ElseIf IsNumeric(in_op1) And IsNumeric(in_section.Operand2) Then
                    out = CType(in_op1, Double) = CType(in_section.Operand2, Double)
                Else
                    out = True
                End If
            Case ">="
                If IsDate(in_op1) And IsDate(in_section.Operand2) Then
                    out = CType(in_op1, Date) >= CType(in_section.Operand2, Date)
                ElseIf IsNumeric(in_op1) And IsNumeric(in_section.Operand2) Then
                    out = CType(in_op1, Double) >= CType(in_section.Operand2, Double)
                Else
                    out = True
                End If
            Case "<="
                If IsDate(in_op1) And IsDate(in_section.Operand2) Then
                    out = CType(in_op1, Date) <= CType(in_section.Operand2, Date)
                ElseIf IsNumeric(in_op1) And IsNumeric(in_section.Operand2) Then
                    out = CType(in_op1, Double) <= CType(in_section.Operand2, Double)
                Else
                    out = True
                End If
            Case "<>"
                If IsDate(in_op1) And IsDate(in_section.Operand2) Then
                    out = CType(in_op1, Date) <> CType(in_section.Operand2, Date)
                ElseIf IsNumeric(in_op1) And IsNumeric(in_section.Operand2) Then
                    out = (CType(in_op1, Double) <> CType(in_section.Operand2, Double))
                Else
                    out = True
                End If
            Case "Contains"
                out = (in_op1.IndexOf(in_section.Operand2) >= 0)

            Case Else
                out = True
        End Select
        Return out

    End Function

#Region " CustomCommand "

    ''' <summary>
    ''' On a change, any extension is trimmed first and then reapplied if the new value is True;
    ''' TrimExtend clears the flag so Extend sees it as False.
    ''' </summary>
    Public Property Extended() As Boolean
        Get
            Return m_extended
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_extended Then
                TrimExtend()
                If Value Then
                    Extend()
                End If
                m_extended = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the flag without calling the Tag's Extend or TrimExtend hooks.
    ''' </summary>
    Public Sub SetExtended(ByVal in_value As Boolean)
        m_extended = in_value
    End Sub

    ''' <summary>
    ''' Reading DisplayProperty here can create it. The flag becomes True whenever the display
    ''' property allows extension, even if Tag does not implement the extend interface.
    ''' </summary>
    Private Sub Extend()
        If Me.DisplayProperty.CanExtend AndAlso Not m_extended Then
            If Not Tag Is Nothing AndAlso TypeOf Tag Is KNDesignMapNodeExtendInterface Then
                CType(Tag, KNDesignMapNodeExtendInterface).Extend(Me)
            End If

            m_extended = True
        End If
    End Sub

    Private Sub TrimExtend()
        If Me.DisplayProperty.CanExtend AndAlso m_extended Then
            If Not Tag Is Nothing AndAlso TypeOf Tag Is KNDesignMapNodeExtendInterface Then
                CType(Tag, KNDesignMapNodeExtendInterface).TrimExtend(Me)
            End If
            m_extended = False
        End If
    End Sub

    ''' <summary>
    ''' When Tag is not a KNTagInterface the conversion fails and the exception is swallowed, so an
    ''' empty list is returned.
    ''' </summary>
    Function CustomCommands() As System.Collections.ArrayList Implements KNTagInterface.CustomCommands

        Try

            If Not Tag Is Nothing Then
                Dim t As KNTagInterface = Tag
                Return t.CustomCommands
            End If
        Catch ex As Exception

        End Try

        Return New ArrayList
    End Function

    ''' <summary>
    ''' Any failure, including a Tag of another type, is silently ignored.
    ''' </summary>
    Sub DoCommand(ByVal in_command As String) Implements KNTagInterface.DoCommand
        Try
            If Not Tag Is Nothing Then
                Dim t As KNTagInterface = Tag
                t.DoCommand(in_command)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when there is no Tag or forwarding fails.
    ''' </summary>
    Function TagInfo() As String Implements KNTagInterface.TagInfo
        Try
            If Not Tag Is Nothing Then
                Dim t As KNTagInterface = Tag
                Return t.TagInfo
            End If
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Double-clicks are forwarded to the Tag; exceptions are swallowed.
    ''' </summary>
    Public Sub OnDoubleClick() Implements KNTagInterface.OnDoubleClick
        Try

            If Not Tag Is Nothing Then
                Dim t As KNTagInterface = Tag
                t.OnDoubleClick()
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
