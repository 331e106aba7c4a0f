' Holds one design-map node as an editable object. The Stub property converts it to and from the
' DranoTo.NorteVo.DesignMapNode transfer object, and g_client.AddNodeRevision writes it to the
' server as a new revision. Reading a stub runs ParameterCollection, which compares the default
' parameters with the node type's attributes and fills three check lists that
' SyncDefaultParameters later applies. Edits arrive through CreateNewVersion(in_knNode, ...),
' which merges an edited copy, raises action answers, can push text and parameters to the linked
' legacy document through an ApplicationLinker, and then commits. m_synced records whether that
' document matches the node, and g_nodeCache is notified after changes.
Imports System.ComponentModel
<CLSCompliant(True)> _
Public Class KNNode
    Private m_nodeID As String
    Private m_displayText As String
    Private m_condition As String
    Private m_legacyObject As KNLegacyObject
    Private m_actionAnswers As ArrayList
    Private m_createTime As Long
    Private m_latestRevision As Integer
    Private m_currentRevision As Integer
    Private m_userID As String
    Private m_ownerID As String
    ''' <summary>
    ''' Local revision string of the linked document, captured by LinkLegacyObject;
    ''' LinkedDocRevision searches the document history relative to it.
    ''' </summary>
    Private m_legacyObjectDocRevision As String
    Private m_nodeTypeId As String
    ''' <summary>
    ''' A revision number queued by NextRevision; -1 means none is pending. CreateNewVersion sends
    ''' it once through SetNodeRevision and then resets it to -1.
    ''' </summary>
    Private m_nextRevision As Integer
    ''' <summary>
    ''' Because the field is WithEvents, m_parameters_AfterChange stays attached to whichever
    ''' collection is currently assigned here, including collections set through Parameters or Stub.
    ''' </summary>
    Private WithEvents m_parameters As KNParameters
    Private WithEvents m_defaultParameters As KNParameters
    Private WithEvents m_customParameters As KNParameters
    ''' <summary>
    ''' Replaced wholesale by the Stub setter when a stub carries answers, and by
    ''' SetActionAnswerForEvent, SetStatusEvent and the legacy-object update methods.
    ''' </summary>
    Public Property ActionAnswers() As ArrayList
        Get
            Return m_actionAnswers
        End Get
        Set(ByVal Value As ArrayList)
            m_actionAnswers = Value
        End Set
    End Property
    Private m_component As KNComponent
    Private m_rtf As String
    ''' <summary>
    ''' Starts True, so a node counts as in step with its linked document until a check or a failed
    ''' push says otherwise.
    ''' </summary>
    Private m_synced As Boolean = True
    Private m_linkedDocRevision As String

    ''' <summary>
    ''' Rebuilds the copy from Me.Stub, then splits this node's parameters into the copy's default
    ''' and custom sub-lists. MergeparametersFromSubLists can later join those sub-lists back into
    ''' one collection.
    ''' </summary>
    Public Function Clone() As KNNode
        Dim knNode As New KNNode()
        knNode.Stub = Stub
        knNode.SubStatuses = SubStatuses
        knNode.m_defaultParameters = New KNParameters()
        knNode.m_customParameters = New KNParameters()
        knNode.OpenTestDocumentTable = OpenTestDocumentTable
        ' The Stub setter has already given the copy a new KNLegacyObject built from the stub, so
        ' only the test-mode flag and, in test mode, the document's local directory and type need
        ' copying by hand.
        If Not knNode.LegacyObject Is Nothing And Not LegacyObject Is Nothing Then
            knNode.LegacyObject.IsTestMode = LegacyObject.IsTestMode
            If knNode.LegacyObject.IsTestMode And Not knNode.LegacyObject.Document Is Nothing And Not Me.LegacyObject.Document Is Nothing Then
                knNode.LegacyObject.Document.m_localDirectory = LegacyObject.Document.m_localDirectory
                knNode.LegacyObject.Document.DocumentType = LegacyObject.Document.DocumentType
            End If
        End If

        For Each parameter As KNParameter In Me.m_parameters
            If parameter.IsDefault Then
                knNode.m_defaultParameters.Add(parameter)
            Else
                knNode.m_customParameters.Add(parameter)
            End If
        Next
        knNode.m_defaultParameters.IsDefaultParamsList = True
        knNode.m_defaultParameters.Node = knNode
        knNode.m_customParameters.Node = knNode
        ' The Stub setter ran ParameterCollection on the copy and filled its check lists. They are
        ' cleared here and then copied from this node, so the copy reports the same pending
        ' default-parameter differences as the original.
        knNode.ResetDefaultParamsCheckMaps()
        If (Not Me.m_mismachingDefParams Is Nothing) Then
            knNode.m_mismachingDefParams = New ArrayList(Me.m_mismachingDefParams)
        End If

        If (Not Me.m_missingDefParams Is Nothing) Then
            knNode.m_missingDefParams = New ArrayList(Me.m_missingDefParams)
        End If

        If (Not Me.m_removedDefParams Is Nothing) Then
            knNode.m_removedDefParams = New ArrayList(Me.m_removedDefParams)
        End If
        Return knNode
    End Function
    Public Sub ResetOutOfSyncStatus()
        m_synced = True
    End Sub

    ''' <summary>
    ''' Builds a new collection with the default parameters first and the custom ones after them,
    ''' and makes it the node's parameter list. Assigning the field directly skips the Parameters
    ''' setter, so the cached condition result is not reset here.
    ''' </summary>
    Public Sub MergeparametersFromSubLists()
        Dim parameters As New KNParameters()
        For Each parameter As KNParameter In Me.m_defaultParameters
            parameters.Add(parameter)
        Next

        For Each parameter As KNParameter In Me.m_customParameters
            parameters.Add(parameter)
        Next
        parameters.Node = Me
        Me.m_parameters = parameters
    End Sub

    ''' <summary>
    ''' Adds one parameter for each default attribute of the node type, to both the main list and
    ''' the default sub-list. Nothing is added when the type has no default list.
    ''' </summary>
    Public Sub InsertDefaultParameters()
        If ((Not Me.NodeType Is Nothing) _
            AndAlso (Not Me.NodeType.DefaultParameters Is Nothing)) Then
            Dim defParam As KNNodeTypeAttribute
            For Each defParam In Me.NodeType.DefaultParameters
                Dim knParam As New KNParameter()
                Me.SyncSingleParam(knParam, defParam)
                Me.Parameters.Add(knParam)
                Me.m_defaultParameters.Add(knParam)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the node has no saved revision yet or when no check is pending (any list
    ''' is Nothing). Otherwise it returns True only when all three lists are empty.
    ''' SyncDefaultParameters sets the lists to Nothing, so the property reads True after it runs.
    ''' </summary>
    Public ReadOnly Property IsDefParamsUpToDate() As Boolean
        Get
            If Me.CurrentRevision = 0 Then
                Return True
            End If
            If Me.m_mismachingDefParams Is Nothing Then
                Return True
            End If
            If Me.m_missingDefParams Is Nothing Then
                Return True
            End If
            If Me.m_removedDefParams Is Nothing Then
                Return True
            End If
            If Me.m_mismachingDefParams.Count = 0 _
               And Me.m_removedDefParams.Count = 0 _
               And Me.m_missingDefParams.Count = 0 Then

                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Copies name, value, unit and attribute ID from a type attribute onto a parameter. Autonumber
    ''' and read-only attributes both make it read-only. For autonumber, every "B" is removed from
    ''' the node ID: with ID "B123", a value "N-#" becomes "N-123" and a value "N" becomes "N123".
    ''' The node ID is skipped while it equals KNSystem.UnassignedDBID.
    ''' </summary>
    Private Sub SyncSingleParam(ByRef param As KNParameter, ByRef defParam As KNNodeTypeAttribute)
        param.Name = defParam.attributeName
        param.Value = defParam.attributeValue
        param.Unit = defParam.unit
        param.IsReadOnly = defParam.readonlyValue Or defParam.autonumber
        param.DefaultIDRef = defParam.attributeId
        If defParam.autonumber And KNSystem.UnassignedDBID <> Me.ID Then
            Dim NodeID As String = Me.ID
            NodeID = NodeID.Replace("B", "")
            If (param.Value.Contains("#")) Then
                param.Value = param.Value.Replace("#", NodeID)
            Else
                param.Value = param.Value + NodeID
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a type change, every current default parameter is marked as removed and every default
    ''' attribute of the new type as missing. SyncDefaultParameters then detaches the old ones and
    ''' adds fresh ones for the new type.
    ''' </summary>
    Public Sub SyncDefParamsOnBlockTypeChanged()
        Me.ResetDefaultParamsCheckMaps()
        Me.m_mismachingDefParams = New ArrayList()
        Me.m_missingDefParams = New ArrayList()
        Me.m_removedDefParams = New ArrayList()

        For Each param As KNParameter In Me.m_parameters
            If param.IsDefault Then
                Me.m_removedDefParams.Add(param.ID)
            End If
        Next
        If Not Me.NodeType Is Nothing AndAlso Not Me.NodeType.DefaultParameters Is Nothing Then
            For Each defParam As KNNodeTypeAttribute In Me.NodeType.DefaultParameters
                Me.m_missingDefParams.Add(defParam.attributeId)
            Next
        End If
        Me.SyncDefaultParameters()
    End Sub

    ''' <summary>
    ''' Runs only when all three check lists exist, which means ParameterCollection or
    ''' SyncDefParamsOnBlockTypeChanged must come first. Removed parameters stay in the list with
    ''' DefaultIDRef cleared, so they become custom ones. Mismatched ones are re-synced from their
    ''' attribute, and missing attributes get new parameters. The lists are then cleared so the same
    ''' differences are not applied twice.
    ''' </summary>
    Public Sub SyncDefaultParameters()
        If Not Me.NodeType Is Nothing _
           AndAlso Not Me.NodeType.DefaultParameters Is Nothing _
           AndAlso Not Me.m_mismachingDefParams Is Nothing _
           AndAlso Not Me.m_missingDefParams Is Nothing _
           AndAlso Not Me.m_removedDefParams Is Nothing Then
            ' m_removedDefParams and m_mismachingDefParams hold parameter IDs, looked up in
            ' Parameters. m_missingDefParams holds attribute IDs, looked up in the type's
            ' DefaultParameters.
            For Each removedParam As String In Me.m_removedDefParams
                Dim oldParam As KNParameter = Me.Parameters.Item(removedParam)
                If Not oldParam Is Nothing Then
                    oldParam.DefaultIDRef = Nothing
                End If
            Next
            For Each changedParam As String In Me.m_mismachingDefParams
                Dim oldParam As KNParameter = Me.Parameters.Item(changedParam)
                If Not oldParam Is Nothing Then
                    Dim newDefParam As KNNodeTypeAttribute = Me.NodeType.DefaultParameters.Item(oldParam.DefaultIDRef)
                    If Not newDefParam Is Nothing Then
                        Me.SyncSingleParam(oldParam, newDefParam)
                    End If
                End If
            Next
            For Each addedParam As String In Me.m_missingDefParams
                Dim newDefParam As KNNodeTypeAttribute = Me.NodeType.DefaultParameters.Item(addedParam)
                If Not newDefParam Is Nothing Then
                    Dim knParam As New KNParameter()
                    Me.SyncSingleParam(knParam, newDefParam)
                    Me.Parameters.Add(knParam)
                End If
            Next
            Me.m_mismachingDefParams = Nothing
            Me.m_missingDefParams = Nothing
            Me.m_removedDefParams = Nothing
        End If
    End Sub

    Public Sub ResetDefaultParamsCheckMaps()
        Me.m_mismachingDefParams = Nothing
        Me.m_missingDefParams = Nothing
        Me.m_removedDefParams = Nothing
    End Sub

    Public ReadOnly Property CustomParemeters() As KNParameters
        Get
            Return Me.m_customParameters
        End Get
    End Property

    Public ReadOnly Property DefaultParemeters() As KNParameters
        Get
            Return Me.m_defaultParameters
        End Get
    End Property

    Private m_subStatus As KNStatuses = Nothing
    Public Property SubStatuses() As KNStatuses
        Get
            Return m_subStatus
        End Get
        Set(ByVal Value As KNStatuses)
            m_subStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Offline nodes get no status list, a create time of 0 (TimeString then shows "") and no
    ''' creating user. Both constructors start with the unsaved ID "KNDB0" and no pending next
    ''' revision.
    ''' </summary>
    Public Sub New(ByVal in_offlineMode As Boolean)
        m_subStatus = Nothing
        If Not in_offlineMode Then
            m_subStatus = New KNStatuses()
        End If
        m_component = Nothing
        Me.ID = "KNDB0"
        m_nextRevision = -1
        m_parameters = New KNParameters()
        m_parameters.Node = Me
        m_createTime = 0
        m_defaultParameters = New KNParameters()
        m_customParameters = New KNParameters()
    End Sub

    Public Sub New()
        m_subStatus = New KNStatuses()
        m_component = Nothing
        Me.ID = "KNDB0"
        m_nextRevision = -1
        m_parameters = New KNParameters()
        m_parameters.Node = Me
        ' Online nodes are stamped with the current time in seconds and, when a user is logged in,
        ' with that user as creator.
        m_createTime = KNTime.GetSecondsFromTime(DateTime.Now)

        If Not g_system.CurrentUser Is Nothing Then
            m_userID = (g_system.CurrentUser.ID)
        End If

        m_defaultParameters = New KNParameters()
        m_customParameters = New KNParameters()
    End Sub

    ''' <summary>
    ''' Falls back to the plain display text while no formatted text is set, so comparing Rtf values
    ''' also catches nodes that only have plain text.
    ''' </summary>
    Public Property Rtf() As String
        Get
            If m_rtf Is Nothing Then
                Return m_displayText
            End If
            Return m_rtf
        End Get
        Set(ByVal Value As String)
            m_rtf = Value
        End Set
    End Property
    Private m_conditionParameter As KNParameter
    Public Property ConditionParameter() As KNParameter
        Get
            Return m_conditionParameter
        End Get
        Set(ByVal Value As KNParameter)
            m_conditionParameter = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty name with no condition parameter does nothing. Otherwise a missing parameter is
    ''' first created on the server as an "In" parameter, and the server's returned object is kept.
    ''' A changed name is sent with UpdateParameter.
    ''' </summary>
    Public WriteOnly Property ConditionName() As String
        Set(ByVal Value As String)
            If m_conditionParameter Is Nothing And Value = "" Then
                Exit Property
            End If
            If m_conditionParameter Is Nothing Then
                Dim tempPara As New KNParameter()
                tempPara.Name = Value
                tempPara.Direction = "In"
                m_conditionParameter = g_client.AddParameter(tempPara)
            End If
            If m_conditionParameter.Name <> Value Then
                m_conditionParameter.Name = Value
                g_client.UpdateParameter(m_conditionParameter)
            End If
        End Set
    End Property

    Private m_conditionalLooks As New ArrayList

    Public Property ConditionalLooks() As ArrayList
        Get
            Return m_conditionalLooks
        End Get
        Set(ByVal Value As ArrayList)
            m_conditionalLooks = Value
        End Set
    End Property


    ''' <summary>
    ''' When this node has display or short text, that text, its condition, legacy object, status
    ''' and parameters are copied into in_stub, and the result is stored as a new revision. The
    ''' server's reply replaces in_stub. Otherwise in_stub is used as given. Returns a node built
    ''' from the stub, or Nothing when the server returned Nothing.
    ''' </summary>
    Friend Function CloneWithStub(ByVal in_stub As DranoTo.NorteVo.DesignMapNode) As KNNode
        Dim newKnNode As New KNNode()
        If Me.DisplayText <> "" Or Me.ShortText <> "" Then
            in_stub.displayText = Me.DisplayText
            in_stub.shortText = Me.ShortText
            If Not Me.m_rtf Is Nothing Then
                in_stub.formattedDisplayText = Me.m_rtf
            End If
            in_stub.createUserID = g_currentUser.ID
            in_stub.condition = Me.Condition
            If Not Me.LegacyObject Is Nothing Then
                in_stub.legacyObject = Me.LegacyObject.Stub
                in_stub.legacyObjectDocRevision = Me.LegacyObjectDocRevision
            End If
            in_stub.status = Me.Status
            ' Me.Stub builds the whole transfer object only to take its parameter array.
            in_stub.parameters = Me.Stub.parameters
            Dim newKnNodeClone As New KNNode()
            newKnNodeClone.Stub = in_stub
            in_stub = g_client.AddNodeRevision(newKnNodeClone)
        End If
        If Not in_stub Is Nothing Then
            newKnNode = New KNNode()
            newKnNode.Stub = in_stub
        Else
            newKnNode = Nothing
        End If
        Return newKnNode
    End Function

    Private m_conditionSatisfied As Boolean
    Private m_satisfiedValid As Boolean
    ''' <summary>
    ''' Changing the condition marks the cached IsConditionSatisfied result as stale.
    ''' </summary>
    Public Property Condition() As String
        Get
            Return m_condition
        End Get
        Set(ByVal Value As String)
            If m_condition <> Value Then
                m_condition = Value
                m_satisfiedValid = False
            End If
        End Set
    End Property

    Private m_type As KNNodeType
    Public ReadOnly Property CreateTime() As Long
        Get
            Return m_createTime
        End Get
    End Property

    Public Property CreateUserID() As String
        Get
            Return m_userID
        End Get
        Set(ByVal Value As String)
            m_userID = Value
        End Set
    End Property

    Public ReadOnly Property CurrentRevision() As Integer
        Get
            Return m_currentRevision
        End Get
    End Property

    ''' <summary>
    ''' Moves the current revision up to the latest one after a commit and tells the node cache.
    ''' RevisionUpdateOnImport does the same without the notification.
    ''' </summary>
    Public Sub UpdateAfterCommit()
        If m_currentRevision < m_latestRevision Then
            m_currentRevision = m_latestRevision
            g_nodeCache.NotifyNodeUpdate(Me.ID)
        End If
    End Sub

    Public Sub RevisionUpdateOnImport()
        If m_currentRevision < Me.LatestRevision Then
            m_currentRevision = Me.LatestRevision
        End If
    End Sub

    Public Property DisplayText() As String
        Get
            If m_displayText Is Nothing Then
                Return ""
            End If
            Return m_displayText
        End Get
        Set(ByVal Value As String)
            If m_displayText <> Value Then
                m_displayText = Value
            End If
        End Set
    End Property

    Public ReadOnly Property LatestRevision() As Integer
        Get
            Return m_latestRevision
        End Get
    End Property

    ''' <summary>
    ''' Without a linked object or a known local document revision, returns the stored value, or ""
    ''' (which is then stored). Otherwise, when nothing is stored yet, it computes a value from the
    ''' document history once and keeps it until the setter replaces it.
    ''' </summary>
    Public Property LinkedDocRevision() As String
        Set(ByVal Value As String)
            m_linkedDocRevision = Value
        End Set
        Get

            If m_legacyObject Is Nothing Or Me.LegacyObjectDocRevision Is Nothing Or Me.LegacyObjectDocRevision = "" Then
                If m_linkedDocRevision Is Nothing Then
                    m_linkedDocRevision = ""
                End If
                Return m_linkedDocRevision
            End If

            Dim tmpDocHist As KNDocumentHistory
            If m_linkedDocRevision Is Nothing Then
                Dim docHist As ArrayList = m_legacyObject.Document.GetHistory()
                ' The first history entry becomes the candidate. A later entry replaces it when
                ' CompareRevision ranks it below the current candidate and above
                ' LegacyObjectDocRevision. An entry that throws during comparison is skipped.
                For Each tmpDocHist In docHist
                    Try
                        If (m_linkedDocRevision Is Nothing) Or (m_linkedDocRevision = "") Then
                            m_linkedDocRevision = tmpDocHist.Revision
                        ElseIf (KNDocument.CompareRevision(tmpDocHist.Revision.Trim(), m_linkedDocRevision.Trim()) < 0) _
                            AndAlso (KNDocument.CompareRevision(tmpDocHist.Revision.Trim(), Me.LegacyObjectDocRevision.Trim()) > 0) Then
                            m_linkedDocRevision = tmpDocHist.Revision
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
            Return m_linkedDocRevision
        End Get
    End Property

    ''' <summary>
    ''' Nothing breaks the link through the legacy object's BreakLink. Any other value goes through
    ''' LinkLegacyObject, which may replace the document or drop the link.
    ''' </summary>
    Public Property LegacyObject() As KNLegacyObject
        Get
            Return m_legacyObject
        End Get
        Set(ByVal Value As KNLegacyObject)
            If Value Is Nothing Then
                Me.BreakLinkToLegacyObject()
            Else
                Me.LinkLegacyObject(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the field directly, so none of LinkLegacyObject's document handling or revision capture
    ''' happens.
    ''' </summary>
    Public Sub SetLegacyObjectSilently(ByVal in_value As KNLegacyObject)
        Me.m_legacyObject = in_value
    End Sub
    Public Property LegacyObjectDocRevision() As String
        Get
            Return m_legacyObjectDocRevision
        End Get
        Set(ByVal Value As String)
            m_legacyObjectDocRevision = Value
        End Set
    End Property

    ''' <summary>
    ''' Values not above LatestRevision are ignored, so an older revision can never be queued.
    ''' </summary>
    Public WriteOnly Property NextRevision() As Integer
        Set(ByVal Value As Integer)
            If Value > LatestRevision Then
                m_nextRevision = Value
            End If
        End Set
    End Property

    Public OpenTestDocumentTable As Hashtable = Nothing
    Public Property ID() As String
        Get
            Return m_nodeID
        End Get
        Set(ByVal Value As String)
            m_nodeID = Value

        End Set
    End Property

    Public Sub ResetID()
        ' "KNDB0" is the unsaved ID. SyncIfParameterModified and LinkLegacyObject treat objects
        ' with this ID as new.
        m_nodeID = "KNDB0"
    End Sub
    ''' <summary>
    ''' When set on the edited node passed to CreateNewVersion, the OnChange action answers are not
    ''' collected.
    ''' </summary>
    Public NoActionDlg As Boolean = False
    ''' <summary>
    ''' Each read builds a new transfer object. Parameter and event-answer arrays stay unset when
    ''' the lists are empty, because ParameterArray and EventAnswerArray return Nothing for empty
    ''' input.
    ''' </summary>
    Friend Property Stub() As DranoTo.NorteVo.DesignMapNode
        Get
            Dim designMapNode As New DranoTo.NorteVo.DesignMapNode()
            With designMapNode
                If Not Me.m_parameters Is Nothing Then
                    .parameters = ParameterArray(Me.m_parameters)
                End If
                If Not Me.m_actionAnswers Is Nothing Then
                    .eventAnswers = EventAnswerArray(Me.m_actionAnswers)
                End If
                If Not Me.m_legacyObject Is Nothing Then
                    .legacyObject = Me.m_legacyObject.Stub
                End If
                .ID = Me.ID
                .displayText = Me.m_displayText
                If Not Me.m_rtf Is Nothing Then
                    .formattedDisplayText = Me.m_rtf
                End If
                .shortText = Me.m_shortText
                ' Conditions are written when either the condition text or the look list exists.
                ' Entry 0 always carries the main condition.
                If Not Me.m_condition Is Nothing Or Not Me.m_conditionalLooks Is Nothing Then
                    .conditions = ConstructConditionArray()
                End If

                .status = Me.m_statusId
                .createUserID = Me.m_userID
                .ownerID = Me.m_ownerID
                .nodeType = Me.m_nodeTypeId
                .legacyObjectDocRevision = Me.m_legacyObjectDocRevision
                .currentRevision = Me.m_currentRevision
                .latestRevision = Me.m_latestRevision
                .createTime = Me.m_createTime
            End With
            Return designMapNode
        End Get
        Set(ByVal Value As DranoTo.NorteVo.DesignMapNode)
            ' Parameters, answers and the legacy object are replaced only when the stub carries
            ' them, so a stub without parameters keeps the current list. Assigning through
            ' Parameters runs ParameterCollection, which also rebuilds the default-parameter check
            ' lists.
            With Value
                Me.m_nodeTypeId = .nodeType
                Me.m_nodeID = .ID
                If (Not .parameters Is Nothing) Then
                    Me.Parameters = ParameterCollection(.parameters)
                End If
                If (Not .eventAnswers Is Nothing) Then
                    Me.m_actionAnswers = EventAnswerCollection(.eventAnswers)
                End If
                If (Not (.legacyObject Is Nothing)) Then
                    Me.m_legacyObject = New KNLegacyObject()
                    Me.m_legacyObject.Stub = .legacyObject
                End If

                Me.m_displayText = .displayText
                ' Only non-empty formatted text overwrites m_rtf, so formatting already on the
                ' node is kept when the stub has none.
                If (Not .formattedDisplayText Is Nothing) AndAlso (.formattedDisplayText.Length > 0) Then
                    Me.m_rtf = .formattedDisplayText
                End If
                Me.m_shortText = .shortText
                Me.ReadConditionArray(.conditions)


                Me.m_statusId = .status
                ' A status of "none" from the server is stored as "0", the same value as a fresh
                ' node's status.
                If Me.m_statusId = "none" Then
                    Me.m_statusId = "0"
                End If
                Me.m_userID = .createUserID
                Me.m_ownerID = .ownerID
                Me.m_legacyObjectDocRevision = .legacyObjectDocRevision
                Me.m_currentRevision = CType(.currentRevision, Integer)
                Me.m_latestRevision = CType(.latestRevision, Integer)
                Me.m_createTime = .createTime
            End With
        End Set
    End Property

    ''' <summary>
    ''' Builds one entry per conditional look plus one for the main condition. With two looks the
    ''' array has 3 entries: index 0 is type 0 (condition text plus the condition parameter's name
    ''' and ID), and indexes 1 and 2 are type 1 (look condition plus ARGB colour).
    ''' </summary>
    Private Function ConstructConditionArray() As DranoTo.NorteVo.Condition()
        Dim condArray(0 + Me.m_conditionalLooks.Count()) As DranoTo.NorteVo.Condition

        condArray(0) = New DranoTo.NorteVo.Condition()
        condArray(0).type = 0
        If Not m_condition Is Nothing Then
            condArray(0).condition = m_condition
        End If
        If Not Me.m_conditionParameter Is Nothing Then
            condArray(0).name = Me.m_conditionParameter.Name
            condArray(0).paramId = Me.m_conditionParameter.ID
        End If
        Dim iConditionIndex As Integer = 1
        Dim blockLook As KNBlockDynamicLook
        For Each blockLook In Me.m_conditionalLooks
            condArray(iConditionIndex) = New DranoTo.NorteVo.Condition()
            condArray(iConditionIndex).condition = blockLook.Condition
            condArray(iConditionIndex).type = 1
            condArray(iConditionIndex).name = ""
            condArray(iConditionIndex).rgb = blockLook.BlockColor.ToArgb()
            iConditionIndex = iConditionIndex + 1
        Next

        Return condArray
    End Function
    ''' <summary>
    ''' Reverses ConstructConditionArray. Every field is reset first, so a stub without conditions
    ''' clears them. When several type-0 entries appear, the last one wins. The condition parameter
    ''' is rebuilt from only its ID and name.
    ''' </summary>
    Private Sub ReadConditionArray(ByVal conditions() As DranoTo.NorteVo.Condition)
        m_condition = ""
        Me.m_conditionParameter = Nothing
        Me.m_conditionalLooks = New ArrayList()

        If conditions Is Nothing OrElse conditions.Length = 0 Then
            Return
        End If

        For Each condition As DranoTo.NorteVo.Condition In conditions
            If condition.type = 0 Then
                m_condition = condition.condition
                If condition.paramId IsNot Nothing Then
                    Me.m_conditionParameter = New KNParameter()
                    Me.m_conditionParameter.ID = condition.paramId
                    If condition.name IsNot Nothing Then
                        Me.m_conditionParameter.Name = condition.name
                    End If
                End If
            Else
                Dim blockLook As New KNBlockDynamicLook(Me)
                blockLook.Condition = condition.condition
                blockLook.BlockColor = Color.FromArgb(condition.rgb)
                Me.m_conditionalLooks.Add(blockLook)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Looks the type up in g_nodeTypes by its ID first, then falls back to the last assigned
    ''' KNNodeType. Failing both, it returns a new placeholder named "unknown" with NoAccess and the
    ''' unassigned ID; the placeholder is not stored.
    ''' </summary>
    Public Property NodeType() As KNNodeType
        Get
            Dim nt As KNNodeType = g_nodeTypes.GetNodeType(Me.m_nodeTypeId)
            If Not nt Is Nothing Then
                Return nt
            Else
                If Not Me.m_type Is Nothing Then
                    Return Me.m_type
                Else
                    nt = New KNNodeType()
                    nt.DisplayName = GetLocalizedString("strUnknown")
                    nt.Feature = KNNodeTypeFeature.NoAccess
                    nt.ID = KNSystem.UnassignedDBID

                    Return nt
                End If
            End If

        End Get
        Set(ByVal Value As KNNodeType)
            ' Changing an existing non-empty type ID asks the server first. The local ID and the
            ' cache change only when the server returns True. m_type is assigned in all cases, but
            ' the getter still prefers the registry entry for the stored ID. Value must not be
            ' Nothing.
            If Value.ID <> Me.m_nodeTypeId And Me.m_nodeTypeId <> "" Then
                Dim result As Boolean = g_client().SetNodeType(Me.OwnerID, Me.ID, Value.ID)
                If result = True Then
                    Me.m_nodeTypeId = Value.ID
                    g_nodeCache.NotifyNodeUpdate(Me.ID)
                End If
            Else
                Me.m_nodeTypeId = Value.ID
            End If
            Me.m_type = Value
        End Set
    End Property
    Public Property OwnerID() As String
        Get
            Return m_ownerID
        End Get
        Set(ByVal Value As String)
            m_ownerID = Value
        End Set
    End Property
    Public Property Parameters() As KNParameters
        Get
            Return Me.m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            ' A new parameter collection makes the cached condition result stale.
            Me.m_parameters = Value
            Me.m_satisfiedValid = False
        End Set
    End Property

    Private m_shortText As String
    Public Property ShortText() As String
        Get
            If m_shortText Is Nothing Then
                Return ""
            End If
            Return m_shortText
        End Get
        Set(ByVal Value As String)
            ' The comparison uses the unfiltered value; the stored text has each control character
            ' replaced by a space, so "A" & vbTab & "B" is stored as "A B".
            If m_shortText <> Value Then
                m_shortText = FilterControlChar(Value)
            End If
        End Set
    End Property

    Private Function FilterControlChar(ByVal in_str As String) As String
        Dim i As Integer
        Dim result As String = ""
        If Not in_str Is Nothing Then
            For i = 0 To in_str.Length - 1
                If Char.IsControl(in_str(i)) Then
                    result = result + " "
                Else
                    result = result + in_str(i)
                End If
            Next
        End If
        Return result
    End Function

    Private m_statusId As String = "0"
    Public Property Status() As String
        Get
            Return m_statusId
        End Get
        Set(ByVal Value As String)
            ' Assigning the field alone raises no status actions. SetStatus is the path that does.
            If m_statusId <> Value Then
                m_statusId = Value
            End If
        End Set
    End Property

    Public Sub AddActionAnswer(ByVal actionAns As ActionAnswer)
        m_actionAnswers.Add((actionAns))
    End Sub

    Private Function BreakLinkToLegacyObject() As Boolean
        If m_legacyObject Is Nothing Then
            Return True
        End If
        Return m_legacyObject.BreakLink(Me)
    End Function

    ''' <summary>
    ''' Returns False when the node type does not parse text or the link is an Excel linker. Returns
    ''' True when there is no legacy object or object type.
    ''' </summary>
    Function AllowParseText(ByVal in_knNode As KNNode) As Boolean
        Dim result As Boolean = True
        If Not Me.NodeType.ParseText Then
            result = False
        ElseIf Me.LegacyObject Is Nothing OrElse Me.LegacyObject.LegacyObjectType Is Nothing Then
            Return True
        Else
            If Me.LegacyObject.LegacyObjectType.ClassName = "ApplicationLinker.ExcelLinker" Then
                result = False
            Else
                result = True
            End If
        End If
        Return (result)
    End Function

    ''' <summary>
    ''' Merges an edited copy into this node and commits it. formatedNode and keepStub capture the
    ''' state before the merge. The first is the "from" text for action answers, and the second
    ''' restores every field when the server rejects the revision.
    ''' </summary>
    Public Function CreateNewVersion(ByVal in_knNode As KNNode, ByVal in_refDesignMap As KNDesignMap, ByVal out_affectedDocs As ArrayList) As Boolean
        Dim needSync As Boolean
        Dim paramsModified As Boolean
        Dim paramChanged As Boolean = False
        Dim conditionChanged As Boolean
        Dim versionCreated As Boolean = False
        Dim formatedNode As String = FormatNode()
        Dim keepStub As DranoTo.NorteVo.DesignMapNode = Stub
        Dim hasOtherChanges As Boolean

        With in_knNode
            ' Rtf on the edited node falls back to its display text, so a plain-text change also
            ' counts here.
            If Me.m_rtf <> in_knNode.Rtf Then
                Me.m_rtf = .Rtf
                needSync = True
            End If
            If Me.m_shortText <> .ShortText Then
                Me.m_shortText = .ShortText
                needSync = True
            End If
            If Me.m_displayText <> .DisplayText Then
                If Me.NodeType.ParseText Then
                    Dim parseText As Boolean = Me.AllowParseText(in_knNode)
                    If Not parseText Then
                        KNMsgBox("ParamsWillNotBeExtracted")
                    End If
                    If parseText Then
                        ' The confirmation dialog may rewrite the edited node's parameter list
                        ' before it is compared in SyncIfParameterModified.
                        Dim confirmDlg = New frmConfirmParameter
                        confirmDlg.SetupForm(.Parameters, Me.m_displayText, .DisplayText)
                        If confirmDlg.NeedConfirm Then
                            confirmDlg.ShowDialog()
                            .Parameters = confirmDlg.GetConsolidatedParameters()
                        End If
                    End If
                End If

                ' paramChanged ends up as CreateNewVersion's in_syncWithSource. The linked
                ' document is pushed only when the type uses the text or SyncIfParameterModified
                ' reports a changed "out" parameter.
                paramChanged = Me.NodeType.UseText
                Me.m_displayText = .DisplayText
                Me.m_rtf = .m_rtf
                needSync = True
            End If
            If Me.m_condition <> .Condition Then
                Me.Condition = .Condition
                conditionChanged = True
            End If

            paramsModified = SyncIfParameterModified(.Parameters, paramChanged)
        End With

        Dim newForamtedString As String = in_knNode.FormatNode()
        If conditionChanged Then ' Condition MUST be at front
            ' SetActionAnswerForEvent assigns m_actionAnswers rather than adding to it, so when
            ' OnChange also fires below, its answers are the ones kept.
            Me.SetActionAnswerForEvent(in_refDesignMap, "OnChangeCondition", formatedNode, newForamtedString)
        End If

        ' OnChange answers are collected only for nodes past their first revision, and only when
        ' the edited node does not suppress the dialog.
        If (needSync Or paramsModified) And Me.CurrentRevision > 1 And Not in_knNode.NoActionDlg Then
            SetActionAnswerForEvent(in_refDesignMap, "OnChange", formatedNode, newForamtedString)
        End If
        hasOtherChanges = Me.OtherChanges(in_knNode)
        ' A node whose edited copy has CurrentRevision 0 is committed even without changes, which
        ' gives it its first revision.
        If paramsModified Or needSync Or conditionChanged Or hasOtherChanges Or in_knNode.CurrentRevision = 0 Then
            versionCreated = Me.CreateNewVersion(paramChanged, out_affectedDocs)
            If versionCreated <> True Then
                Me.Stub = keepStub
            End If
        End If
        Return versionCreated
    End Function

    ''' <summary>
    ''' Reports whether conditional looks or the condition parameter differ, and adopts the other
    ''' node's values. Different counts mean a change. Otherwise two looks sharing a colour but not
    ''' a condition, or a condition but not a colour, mean a change. For example, red "x&gt;1"
    ''' against red "x&gt;2" is a change. A look with no counterpart sharing either value is also a
    ''' change.
    ''' </summary>
    Private Function OtherChanges(ByVal in_node As KNNode) As Boolean
        Dim bRet As Boolean = False
        Dim blockA As KNBlockDynamicLook
        Dim blockB As KNBlockDynamicLook
        If (Me.m_conditionalLooks.Count = in_node.ConditionalLooks.Count) Then
            For Each blockA In Me.m_conditionalLooks
                Dim bSameCorner As Boolean = False
                For Each blockB In in_node.ConditionalLooks
                    bRet = ((blockA.BlockColor.ToArgb() = blockB.BlockColor.ToArgb()) _
                            And (blockA.Condition <> blockB.Condition)) _
                            Or ((blockA.Condition = blockB.Condition) _
                            And (blockA.BlockColor.ToArgb() <> blockB.BlockColor.ToArgb()))
                    bSameCorner = bSameCorner Or (blockA.Condition = blockB.Condition) Or (blockA.BlockColor.ToArgb() = blockB.BlockColor.ToArgb())
                    If bRet Then
                        Exit For
                    End If
                Next
                bRet = bRet Or (Not bSameCorner)
                If bRet Then
                    Exit For
                End If
            Next
        Else
            bRet = True
        End If

        If bRet Then
            Me.m_conditionalLooks = in_node.ConditionalLooks
        End If

        ' The condition parameter is compared, by presence and then name, only when the looks
        ' matched. It is then adopted even when the names are equal.
        If Not bRet Then
            If (Me.m_conditionParameter Is Nothing And in_node.ConditionParameter Is Nothing) Then
                'so far so good
            ElseIf Not Me.m_conditionParameter Is Nothing And Not in_node.ConditionParameter Is Nothing Then
                bRet = Me.m_conditionParameter.Name <> in_node.ConditionParameter.Name
            Else
                bRet = True
            End If
            Me.m_conditionParameter = in_node.ConditionParameter
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Deletes blank-named parameters from the edited list. Reports a change for new ("KNDB0") or
    ''' unknown IDs, for parameters the edit dropped, and for any name, value, unit, direction or
    ''' default-flag difference. Renames of saved parameters are sent to the server at once. The
    ''' edited collection itself then becomes this node's list.
    ''' </summary>
    Private Function SyncIfParameterModified(ByVal in_paras As KNParameters, ByRef out_needSync As Boolean) As Boolean
        Dim needSync As Boolean
        Dim param As KNParameter
        Dim paraToRemove As ArrayList = New ArrayList()
        For Each param In in_paras
            If param.Name.Trim() = "" Then
                paraToRemove.Add(param)
            ElseIf (param.ID = "KNDB0") Or Not m_parameters.Has(param.ID) Then
                needSync = True
            End If
        Next
        ' Removal happens after the loop because the collection is being enumerated above.
        For Each param In paraToRemove
            in_paras.Remove(param)
        Next


        For Each param In m_parameters
            If Not in_paras.Has(param.ID) Then
                needSync = True
            End If
        Next

        For Each param In m_parameters

            Dim otherParam As KNParameter = in_paras.Item(param.ID)
            If otherParam Is Nothing Then
                Continue For
            End If
            If Not otherParam.ID = "KNDB0" Then
                If otherParam.Name <> param.Name Then
                    g_client.UpdateParameter(otherParam)
                End If
            End If

            If (otherParam.Name <> param.Name) Or _
               (param.Value <> otherParam.Value) Or _
               (param.Unit <> otherParam.Unit) Or _
               (param.Direction <> otherParam.Direction) Or _
               (param.IsDefault <> otherParam.IsDefault) Then

                needSync = True
                ' Sets out_needSync only when the changed parameter's current direction is "out"
                ' (compared without case); it never clears the flag.
                out_needSync = (out_needSync) Or (param.Direction IsNot Nothing AndAlso param.Direction.ToLower() = "out")
            End If
        Next

        Me.Parameters = in_paras

        Return needSync

    End Function

    ''' <summary>
    ''' m_statusId is assigned first, so SetStatusEvent reads the OnSet actions of the new status
    ''' and gets the previous ID as from and the new ID as to. The version is written without
    ''' pushing to the linked document.
    ''' </summary>
    Friend Sub SetStatus(ByVal in_status As KNStatus, ByVal in_refDesignMap As KNDesignMap)
        ' Assigning the status the node already has does nothing: no actions and no new revision.
        If in_status.ID <> Me.m_statusId Then
            Dim oldStatusId As String = Me.m_statusId
            Me.m_statusId = in_status.ID
            Me.SetStatusEvent(in_refDesignMap, oldStatusId, in_status.ID)
            Me.CreateNewVersion(False, New ArrayList())
        End If
    End Sub
    ''' <summary>
    ''' Writes the node as a new server revision. Returns False when the server returns Nothing;
    ''' local fields then keep their values.
    ''' </summary>
    Public Function CreateNewVersion(ByVal in_syncWithSource As Boolean, ByVal out_affectedDocuemnts As ArrayList) As Boolean
        ' A node with parameters but no short text is named after its only parameter, or given the
        ' localized "variables" label when there are several.
        If m_parameters.Count > 0 And Me.m_shortText = "" Then
            If (m_parameters.Count = 1) Then
                m_shortText = m_parameters(0).Name
            Else
                m_shortText = GetLocalizedString("strVariables")
            End If
        End If
        g_status.Status = String.Format(GetLocalizedString("updatingNode"), Me.ShortText)
        If (m_nextRevision <> -1) Then
            g_client.SetNodeRevision((Me.ID), m_nextRevision)
            m_nextRevision = -1
        End If

        ' Failing to push to the linked document only clears the status bar. The revision below is
        ' still written.
        If (Not m_legacyObject Is Nothing) And in_syncWithSource Then
            g_status.Status = String.Format(GetLocalizedString("statusUpdatingLinkedDocument"), m_legacyObject.Document.Name)
            If Not Me.SyncWithLinkedObject(out_affectedDocuemnts) Then
                g_status.Status = ""
            End If
        End If

        m_userID = g_currentUser.ID
        Dim ns As DranoTo.NorteVo.DesignMapNode = Stub
        ' The stub goes through a temporary node, so a rejected revision leaves this node
        ' untouched. On success the server's stub is applied but the local action answers are
        ' kept.
        Dim tempNode As New KNNode()
        tempNode.Stub = ns
        ns = g_client.AddNodeRevision(tempNode)
        If Not ns Is Nothing Then
            Dim actionAnswers As ArrayList = m_actionAnswers
            Stub = ns
            m_actionAnswers = actionAnswers
            g_nodeCache.NotifyNodeUpdate(Me.ID)
        End If
        g_status.Status = ""
        Return Not ns Is Nothing
    End Function

    ''' <summary>
    ''' Formats one section as the bracketed name on its own line, then the content and a newline.
    ''' Empty content yields a blank line, e.g. "[Name]", "", "".
    ''' </summary>
    Private Function GetFormatSelection(ByVal in_SectionName As String, ByVal in_SectionContent As String) As String
        If in_SectionContent = "" Then
            Return "[" & in_SectionName & "]" & vbNewLine & vbNewLine
        Else
            Return "[" & in_SectionName & "]" & vbNewLine & in_SectionContent & vbNewLine
        End If

    End Function
    ''' <summary>
    ''' Builds the text used as the before and after notes of action answers. On Error Resume Next
    ''' means a failing statement, such as a user lookup, is skipped and the remaining sections are
    ''' still added.
    ''' </summary>
    Public Function FormatNode() As String
        On Error Resume Next
        Dim formattedString As String = Me.GetFormatSelection(GetLocalizedString("strName"), Me.ShortText)
        formattedString = formattedString & Me.GetFormatSelection(GetLocalizedString("strContent"), Me.DisplayText)
        formattedString = formattedString & Me.GetFormatSelection(GetLocalizedString("strUser"), g_users.GetUserByID(Me.CreateUserID).Name)
        Dim cParameter As KNParameter
        Dim customParamsStr, defaultParamsStr As String
        customParamsStr = ""
        defaultParamsStr = ""
        For Each cParameter In Me.m_parameters
            If (cParameter.IsDefault) Then
                defaultParamsStr = defaultParamsStr & cParameter.FormatParameter() & vbNewLine
            Else
                customParamsStr = customParamsStr & cParameter.FormatParameter() & vbNewLine
            End If
        Next

        ' Default and custom parameters get separate sections, and each is written only when it
        ' has at least one parameter.
        If Not "" = defaultParamsStr Then
            formattedString = formattedString & Me.GetFormatSelection(GetLocalizedString("strParameters"), defaultParamsStr)
        End If

        If Not "" = customParamsStr Then
            formattedString = formattedString & Me.GetFormatSelection(GetLocalizedString("strCustomParameters"), customParamsStr)
        End If

        If (Me.m_condition <> "") Then
            Dim knCondition As KNCondition = New KNCondition()
            knCondition.SetupCondition(Me.m_condition, Me.m_parameters)
            formattedString = formattedString & Me.GetFormatSelection(GetLocalizedString("strCondition"), knCondition.DisplayString)
        End If

        Return formattedString
    End Function
    Public Function GetContainingDesignMaps(Optional ByVal in_dmxOnly As Boolean = False) As KNDesignMap()
        Return g_client.GetDesignMapsForNode(Me.ID, in_dmxOnly)
    End Function
    ''' <summary>
    ''' Builds one node per revision returned by the server. Any exception, including one raised by
    ''' LBound on an unset array, makes the method return Nothing instead of a partial list.
    ''' </summary>
    Public Function GetHistory() As ArrayList
        Dim history As New ArrayList()
        Dim tmpNode As KNNode
        Dim nodes() As DranoTo.NorteVo.DesignMapNode = g_client.GetNodeInfo(Me.ID)

        Try
            Dim i As Int16
            For i = LBound(nodes) To UBound(nodes)
                tmpNode = New KNNode()
                tmpNode.Stub = nodes(i)
                history.Add(tmpNode)
            Next
            GetHistory = history
        Catch ex As Exception
            GetHistory = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Asks the server for one revision. Returns Nothing unless exactly one node comes back, and
    ''' also on any exception.
    ''' </summary>
    Public Function GetRevision(ByVal in_revision As Long) As KNNode
        Dim nodes() As DranoTo.NorteVo.DesignMapNode = g_client.GetNodeRevision(Me.ID, in_revision)
        Try
            If nodes Is Nothing Then
                Return Nothing
            End If

            If Not 1 = nodes.Length Then
                Return Nothing
            End If
            Dim node As New KNNode()
            node.Stub = nodes(0)
            Return node
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans the full history for the node whose CurrentRevision matches. This is one server call
    ''' for all revisions, unlike the Long overload, which asks for one.
    ''' </summary>
    Public Function GetRevision(ByVal in_revision As Integer) As KNNode
        Dim history As New ArrayList()
        history = Me.GetHistory()
        If history Is Nothing Then
            Return Nothing
        End If
        For Each currNode As KNNode In history
            If currNode.CurrentRevision = in_revision Then
                Return currNode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only parameters present in both nodes with the same ID are compared, by name, value and
    ''' unit. A parameter missing from in_node does not make the result False.
    ''' </summary>
    Public Function HasAllCurrentParameterOf(ByVal in_node As KNNode) As Boolean
        Dim hasAll As Boolean = True
        For Each currParam As KNParameter In m_parameters
            For Each otherParam As KNParameter In in_node.Parameters
                If (currParam.ID = otherParam.ID) And ((currParam.Name <> otherParam.Name) _
                    Or (currParam.Value <> otherParam.Value) Or (currParam.Unit <> otherParam.Unit)) Then
                    hasAll = False
                    Exit For
                End If
            Next
            If Not hasAll Then
                Exit For
            End If
        Next

        Return hasAll
    End Function

    Public Function HasEmptyParameter() As Boolean
        Dim bRet As Boolean = False
        For Each currParam As KNParameter In m_parameters
            ' VB string comparison treats Nothing as "", so an unset value also counts as empty.
            If currParam.Value = "" Then
                bRet = True
                Exit For
            End If
        Next


        Return bRet
    End Function
    ''' <summary>
    ''' An empty or unset condition always counts as satisfied. Otherwise KNCondition evaluates it
    ''' against the current parameters whenever m_satisfiedValid is False. The Condition and
    ''' Parameters setters and the AfterChange handler clear that flag.
    ''' </summary>
    Public ReadOnly Property IsConditionSatisfied() As Boolean
        Get
            If m_condition Is Nothing OrElse m_condition = "" Then
                Return True
            End If
            If Not m_satisfiedValid Then
                Dim cond As New KNCondition()
                cond.SetupCondition(m_condition, m_parameters)
                m_conditionSatisfied = cond.IsSatisfied()
            End If
            Return m_conditionSatisfied
        End Get
    End Property

    ''' <summary>
    ''' Without a refresh, returns the cached flag. With a refresh, the linker is loaded with the
    ''' current text and parameters and asked whether the object changed. A changed result updates
    ''' the flag and notifies the cache. In test mode the legacy object is also registered in
    ''' OpenTestDocumentTable under the legacy object's ID.
    ''' </summary>
    Public Function IsLinkedObjectSynced(ByVal in_refresh As Boolean) As Boolean
        If m_legacyObject Is Nothing Then
            Return True
        End If

        If in_refresh Then
            Dim appLinker As ApplicationLinker = g_applicationLinkers.GetApplicationLinker(Me.LegacyObject.LegacyObjectType)
            appLinker.SetDisplayText(Me.m_displayText, Me.Rtf)
            appLinker.SetParameters(Me.m_parameters)
            Dim changed As Boolean = False
            Dim synced As Boolean = Not appLinker.IsObjectChanged(m_legacyObject, changed)
            If synced <> Me.m_synced Then
                Me.m_synced = synced
                g_nodeCache.NotifyNodeUpdate(Me.ID)
            End If
            If Not OpenTestDocumentTable Is Nothing _
               And Not m_legacyObject.Document Is Nothing _
               And m_legacyObject.IsTestMode Then
                If Not (OpenTestDocumentTable.Contains(m_legacyObject.ID)) Then
                    OpenTestDocumentTable.Add(m_legacyObject.ID, m_legacyObject)
                End If
            End If
        End If
        Return Me.m_synced
    End Function

    ''' <summary>
    ''' Same comparison as IsLinkedObjectSynced, but against a consistency-check copy of the legacy
    ''' object. The copy is registered in the caller's table under its document ID rather than the
    ''' legacy object ID.
    ''' </summary>
    Public Function TestConsitencySynced(ByVal in_openDocumentTable As Hashtable) As Boolean
        Dim synced As Boolean = True
        If m_legacyObject Is Nothing Then
            Return True
        End If
        Dim appLinker As ApplicationLinker = g_applicationLinkers.GetApplicationLinker(Me.LegacyObject.LegacyObjectType)
        appLinker.SetDisplayText(Me.m_displayText, Me.Rtf)
        appLinker.SetParameters(Me.m_parameters)
        Dim testLegacyObject As KNLegacyObject = Me.LegacyObject.CreateConsistencyCheckLegacyObject
        Dim bChangedNoChanged As Boolean = False
        synced = Not appLinker.IsObjectChanged(testLegacyObject, bChangedNoChanged)
        If synced <> Me.m_synced Then
            Me.m_synced = synced
            g_nodeCache.NotifyNodeUpdate(Me.ID)
        End If

        If Not in_openDocumentTable Is Nothing _
           And Not testLegacyObject.Document Is Nothing Then
            If Not (in_openDocumentTable.Contains(testLegacyObject.Document.ID)) Then
                in_openDocumentTable.Add(testLegacyObject.Document.ID, testLegacyObject)
            End If
        End If
        Return synced
    End Function

    Friend Function IsLinkedObjectSynced() As Boolean
        Return Me.IsLinkedObjectSynced(False)
    End Function

    Public ReadOnly Property IsOwnerForeign() As Boolean
        Get
            ' "SYS1" as owner marks the node as belonging to a foreign design map.
            Return (m_ownerID = "SYS1")
        End Get
    End Property

    Public ReadOnly Property IsRemoved() As Boolean
        Get
            ' Compared in lower case, so "Removed" and "REMOVED" both count.
            Return LCase(m_statusId) = "removed"
        End Get
    End Property

    ''' <summary>
    ''' An unsaved legacy object on the "LOGICAL_DOCUMENT" document gets a new KNDocument whose ID
    ''' is its Reference and whose name is the node's short text, and no revision is read. Otherwise
    ''' a legacy object without a document is dropped. One with a document records the local
    ''' revision, calling HasNewerVersion first when no local revision is known yet.
    ''' </summary>
    Private Sub LinkLegacyObject(ByVal in_legacyObject As KNLegacyObject)
        If Not in_legacyObject Is Nothing Then
            m_legacyObject = in_legacyObject
            If (in_legacyObject.ID = "KNDB0") AndAlso Not in_legacyObject.Document Is Nothing AndAlso ("LOGICAL_DOCUMENT" = in_legacyObject.Document.ID) Then
                Dim kdDocument As New KNDocument()
                kdDocument.ID = in_legacyObject.Reference
                kdDocument.Name = Me.ShortText
                m_legacyObject.Document = kdDocument
                Return
            End If

            If (m_legacyObject.Document Is Nothing) Then
                m_legacyObject = Nothing
            Else
                If (in_legacyObject.Document.GetLocalRevision() Is Nothing) Then
                    in_legacyObject.Document.HasNewerVersion()
                End If
                m_legacyObjectDocRevision = in_legacyObject.Document.GetLocalRevision()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The replacement takes over the old parameter's direction and reference. When both units are
    ''' set and differ, its value is converted into the old unit with format "#.####" and the old
    ''' unit is kept, so conditions and links see the same unit as before.
    ''' </summary>
    Public Sub ReplaceParameter(ByVal in_paraID As String, ByVal in_newPara As KNParameter)
        Dim replacedPara As KNParameter = Me.m_parameters.Item(in_paraID)
        If Not replacedPara Is Nothing Then
            If ((replacedPara.Unit <> in_newPara.Unit) And (Not replacedPara.Unit = "") And (Not in_newPara.Unit = "")) Then
                in_newPara.Value = g_units.Convert(in_newPara.Value, in_newPara.Unit, replacedPara.Unit, "#.####")
                in_newPara.Unit = replacedPara.Unit
            End If
            in_newPara.Direction = replacedPara.Direction
            in_newPara.Reference = replacedPara.Reference
            Me.RemoveParameter(replacedPara)
            Me.m_parameters.Add(in_newPara)
            ' References are matched as "$", the ID and a space, so "$P1 > 3" becomes "$P9 > 3". A
            ' reference at the very end of the condition, with no space after it, is matched as
            ' well.
            Dim temp As String = Replace(Me.Condition & " ", "$" & in_paraID & " ", "$" & in_newPara.ID & " ")
            Me.Condition = temp.Substring(0, temp.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' Removing an "OUT" parameter that has a reference also breaks the legacy-object link, since
    ''' that parameter fed the linked document.
    ''' </summary>
    Private Sub RemoveParameter(ByVal in_para As KNParameter)
        If Not in_para.Reference = "" And UCase(in_para.Direction) = "OUT" And Not m_legacyObject Is Nothing Then
            Me.BreakLinkToLegacyObject()
        End If
        Me.m_parameters.Remove(in_para)
    End Sub

    ''' <summary>
    ''' Loads the owner's design map when none is given, and adds this node to it when it is not yet
    ''' present, so that CurrentNode can be set. It then collects the answers for this node type's
    ''' event. The result replaces m_actionAnswers.
    ''' </summary>
    Private Sub SetActionAnswerForEvent(ByVal in_designMap As KNDesignMap, ByVal in_event As String, ByVal in_fromNote As String, ByVal in_toNote As String)
        Dim action As Actions = g_system.GetActions()
        If in_designMap Is Nothing Then
            in_designMap = g_client.GetDesignMapByID(m_ownerID)
        End If


        If (in_designMap.Nodes.Item(Me.ID) Is Nothing) Then
            in_designMap.Nodes.Add(Me.ID, False)
        End If
        in_designMap.CurrentNode = in_designMap.Nodes.Item(Me.ID)
        Dim eventsList As ArrayList = action.GetActionsForNode(Me.NodeType.ID, in_event)
        Me.m_actionAnswers = action.GetActionAnswers(eventsList, in_designMap, in_fromNote, in_toNote)
    End Sub

    ''' <summary>
    ''' Reads the OnSet actions of the status now in m_statusId, so SetStatus must assign the new
    ''' status before calling. An unknown status leaves the answers unchanged.
    ''' </summary>
    Private Sub SetStatusEvent(ByVal in_designMap As KNDesignMap, ByVal in_from As String, ByVal in_to As String)
        If (in_designMap Is Nothing) Then
            in_designMap = g_client.GetDesignMapByID(Me.OwnerID)
        End If

        in_designMap.CurrentNode = in_designMap.Nodes.Item(Me.ID)
        Dim curStatus As KNStatus = g_statuses.GetStatus(Me.m_statusId)
        If Not curStatus Is Nothing Then
            Dim eventsList As ArrayList = curStatus.GetActions("OnSet")
            Me.m_actionAnswers = g_actions.GetActionAnswers(eventsList, in_designMap, in_from, in_to)
        End If
    End Sub
    Public Sub ShowActionAnswers(ByVal in_from As String, ByVal in_to As String)
        g_system.GetActions.ShowActionAnswers(m_actionAnswers, in_from, in_to)
    End Sub

    ''' <summary>
    ''' Pushes this node's text and parameters into the linked document and reads back what the
    ''' linker stored. Returns True when there is no link, no linker, nothing changed, or a
    ''' test-mode object points at a non-test document. Returns False on a missing document, a
    ''' failed Excel or Word checkout, a missing target object, a failed push or any exception.
    ''' </summary>
    Public Function SyncWithLinkedObject(ByVal out_affectedDocument As ArrayList) As Boolean
        Dim kr As Boolean = True
        If Not m_legacyObject Is Nothing Then
            Try
                If (m_legacyObject.Document Is Nothing) Then
                    If Not m_legacyObject.IsTestMode Then
                        Me.m_synced = False
                    End If
                    Return False
                Else
                    If m_legacyObject.IsTestMode AndAlso Not m_legacyObject.Document.IsTestDocument Then
                        Return True
                    End If
                    If "ApplicationLinker.ExcelLinker" = m_legacyObject.LegacyObjectType.ClassName _
                       OrElse "ApplicationLinker.WordLinker" = m_legacyObject.LegacyObjectType.ClassName Then
                        ' Excel and Word documents are first fetched in their latest version from
                        ' the repository. Any non-zero result aborts the push and marks the node
                        ' unsynced.
                        If g_system.Repository.GetLatestVersion(m_legacyObject.Document, False) <> 0 Then
                            KNMsgBox("msgFailedToCheckOut", m_legacyObject.Document.Name)
                            Me.m_synced = False
                            Return False
                        End If
                    End If

                    Dim appLinker As ApplicationLinker = g_applicationLinkers.GetApplicationLinker(Me.LegacyObject.LegacyObjectType)

                    If Not appLinker Is Nothing Then
                        Dim bChangedNoChanged As Boolean = False

                        appLinker.SetDisplayText(Me.m_displayText, Me.m_rtf)
                        appLinker.SetParameters(Me.m_parameters)
                        If Not appLinker.IsObjectChanged(m_legacyObject, bChangedNoChanged) Then
                            Return True
                        End If
                        ' A change reported together with bChangedNoChanged is treated as a
                        ' missing target object: the node is marked unsynced and nothing is
                        ' pushed.
                        If (bChangedNoChanged) Then
                            KNMsgBox("msgCannotSyncMissingObj")
                            Me.m_synced = False
                            Return False
                        End If
                        appLinker.SetDisplayText(Me.m_displayText, Me.m_rtf)
                        appLinker.SetParameters(Me.m_parameters)

                        kr = appLinker.SetSelectedObject(m_legacyObject, out_affectedDocument)
                        If kr Then
                            If Not OpenTestDocumentTable Is Nothing _
                                And Not m_legacyObject.Document Is Nothing _
                                And m_legacyObject.IsTestMode Then
                                If Not (OpenTestDocumentTable.Contains(m_legacyObject.ID)) Then
                                    OpenTestDocumentTable.Add(m_legacyObject.ID, m_legacyObject)
                                End If
                            End If
                            ' After a successful push, parameters and display text come back from
                            ' the linker, so values the linker adjusted become the node's values.
                            Me.Parameters = appLinker.GetParameters()
                            Me.m_displayText = appLinker.GetDisplayText(Me.m_rtf)
                            If Not m_legacyObject.Document Is Nothing Then
                                Dim docExists As Boolean = False
                                ' Each document is added to the affected list at most once,
                                ' matched by ID.
                                For Each affectedDoc As KNDocument In out_affectedDocument
                                    If (affectedDoc.ID = m_legacyObject.Document.ID) Then
                                        docExists = True
                                        Exit For
                                    End If
                                Next
                                If Not docExists Then
                                    out_affectedDocument.Add(m_legacyObject.Document)
                                End If
                            End If
                            Me.m_synced = True
                        Else
                            Me.m_synced = False
                        End If
                    End If
                End If
            Catch ex As Exception
                kr = False
            End Try
        End If
        Return kr
    End Function

    ''' <summary>
    ''' Pulls the latest data from the linked document into input parameters. The linker works on a
    ''' clone, so EqualsTo compares the old and new values. Only a difference writes a revision,
    ''' stamped with the current user and the given answers. A failed read marks the node unsynced
    ''' and notifies the cache. Exceptions are swallowed.
    ''' </summary>
    Public Sub UpdateFromLegacyObject(ByVal in_ans As ArrayList)
        If (Me.m_legacyObject Is Nothing) OrElse (Not Me.m_parameters.HasInParameters()) Then
            Exit Sub
        End If
        Try
            Dim appLinker As ApplicationLinker = g_applicationLinkers.GetApplicationLinker(Me.LegacyObject.LegacyObjectType)
            If Not appLinker Is Nothing Then
                appLinker.SetDisplayText(Me.m_displayText, Me.Rtf)
                appLinker.SetParameters(Me.m_parameters.Clone())
                If Not OpenTestDocumentTable Is Nothing _
                   And Not m_legacyObject.Document Is Nothing _
                   And m_legacyObject.IsTestMode Then
                    If Not (OpenTestDocumentTable.Contains(m_legacyObject.ID)) Then
                        OpenTestDocumentTable.Add(m_legacyObject.ID, m_legacyObject)
                    End If
                End If

                If appLinker.UpdateLatestObjectData(Me.m_legacyObject) Then
                    Me.m_synced = True
                    If Not Me.m_parameters.EqualsTo(appLinker.GetParameters()) Then
                        Me.Parameters = appLinker.GetParameters()
                        Me.m_userID = g_currentUser.ID
                        Me.m_actionAnswers = in_ans
                        Me.Stub = g_client.AddNodeRevision(Me)
                        g_nodeCache.NotifyNodeUpdate(Me.ID)
                    End If
                Else
                    If Me.m_synced = True Then
                        Me.m_synced = False
                        g_nodeCache.NotifyNodeUpdate(Me.ID)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Test-run form of UpdateFromLegacyObject: nothing is sent to the server. A parameter change
    ''' bumps the latest and current revision numbers locally and returns True. Test-mode objects
    ''' need a test document, or nothing happens.
    ''' </summary>
    Friend Function TestUpdateFromLegacyObject(ByVal in_ans As ArrayList) As Boolean
        Dim bVersionCreated As Boolean = False
        If Me.m_legacyObject Is Nothing _
           OrElse Not Me.m_parameters.HasInParameters() Then
            Return False
        End If
        If Me.m_legacyObject.IsTestMode And ((Me.m_legacyObject.Document Is Nothing) OrElse Not Me.m_legacyObject.Document.IsTestDocument) Then
            Return False
        End If

        Try
            Dim appLinker As ApplicationLinker = g_applicationLinkers.GetApplicationLinker(Me.LegacyObject.LegacyObjectType)
            If Not appLinker Is Nothing Then
                appLinker.SetDisplayText(Me.m_displayText, Me.Rtf)
                appLinker.SetParameters(Me.m_parameters.Clone())
                If Not OpenTestDocumentTable Is Nothing _
                   And Not m_legacyObject.Document Is Nothing _
                   And m_legacyObject.IsTestMode Then
                    If Not (OpenTestDocumentTable.Contains(m_legacyObject.ID)) Then
                        OpenTestDocumentTable.Add(m_legacyObject.ID, m_legacyObject)
                    End If
                End If
                If appLinker.UpdateLatestObjectData(Me.m_legacyObject) Then
                    Me.m_synced = True
                    If Not Me.m_parameters.EqualsTo(appLinker.GetParameters()) Then
                        Me.Parameters = appLinker.GetParameters()
                        Me.m_userID = g_currentUser.ID
                        Me.m_actionAnswers = in_ans
                        Me.m_latestRevision += 1
                        Me.m_currentRevision = Me.m_latestRevision
                        bVersionCreated = True
                    End If
                Else
                    If Me.m_synced = True Then
                        Me.m_synced = False
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return bVersionCreated
    End Function

    Public ReadOnly Property User() As KNUser
        Get
            Return g_users.GetUserByID(m_userID)
        End Get
    End Property

    ''' <summary>
    ''' A create time of 0, as set for offline nodes, gives an empty string.
    ''' </summary>
    Public ReadOnly Property TimeString() As String
        Get
            If Not Me.CreateTime = 0 Then
                Return KNTime.GetTimeFormSecond(Me.CreateTime)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies this node into a new in-memory node for a test run. The stub carries no parameters
    ''' and no legacy object; the parameters are cloned and assigned afterwards. An Excel link on a
    ''' type not meant for viewers only goes through LinkLegacyObject so its document revision is
    ''' captured. Other links are assigned directly.
    ''' </summary>
    Public Function CreateTestNode(ByVal in_testKey As String) As KNNode
        Dim stubNode As New DranoTo.NorteVo.DesignMapNode()
        With stubNode
            .displayText = m_displayText
            If Not m_rtf Is Nothing Then
                .formattedDisplayText = m_rtf
            End If
            .shortText = m_shortText
            .conditions = ConstructConditionArray()
            .status = m_statusId
            .ID = m_nodeID
            .ownerID = m_ownerID
            .nodeType = m_nodeTypeId
            .createUserID = Me.CreateUserID
            .createTime = Me.CreateTime
            .currentRevision = Me.CurrentRevision
            .latestRevision = Me.LatestRevision
        End With
        Dim node As New KNNode()
        With node
            .Stub = stubNode
            .Parameters = m_parameters.Clone()
            If Not Me.m_legacyObject Is Nothing Then
                If (Not .NodeType.IsForViewerOnly) And "ApplicationLinker.ExcelLinker" = Me.LegacyObject.LegacyObjectType.ClassName Then
                    .LinkLegacyObject(Me.m_legacyObject.CreateTestLegacyObject(in_testKey, True))
                Else
                    .m_legacyObject = Me.m_legacyObject.CreateTestLegacyObject(in_testKey, False)
                End If
            End If
        End With
        Return node
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty list, which leaves the stub's eventAnswers unset.
    ''' </summary>
    Private Function EventAnswerArray(ByVal in_actionAnswers As ArrayList) As DranoTo.NorteVo.EventAnswer()
        Dim i As Int16
        Dim ansArray(0) As DranoTo.NorteVo.EventAnswer
        If 0 < in_actionAnswers.Count Then
            ReDim ansArray(in_actionAnswers.Count - 1)
            For i = 0 To in_actionAnswers.Count - 1
                ansArray(i) = CType(in_actionAnswers.Item(i), ActionAnswer).Stub
            Next
            EventAnswerArray = ansArray
        Else
            EventAnswerArray = Nothing
        End If
    End Function

    ''' <summary>
    ''' An unset array makes UBound throw; the exception is caught and an empty list is returned.
    ''' </summary>
    Private Function EventAnswerCollection(ByVal eventAnswers() As DranoTo.NorteVo.EventAnswer) As ArrayList
        Dim answers As New ArrayList()
        Try
            Dim i As Int16
            For i = 0 To UBound(eventAnswers)
                Dim ansr As New ActionAnswer()
                ansr.Stub = eventAnswers(i)
                answers.Add(ansr)
            Next
        Catch eI As Exception

        End Try
        Return answers
    End Function

    ''' <summary>
    ''' Pending differences between default parameters and node-type attributes. Mismatching and
    ''' removed hold parameter IDs; missing holds attribute IDs. Nothing means no check is pending.
    ''' </summary>
    Private m_mismachingDefParams As ArrayList
    Private m_missingDefParams As ArrayList
    Private m_removedDefParams As ArrayList

    ''' <summary>
    ''' Converts stub parameters and rebuilds the three check lists. Each default parameter is
    ''' matched to a type attribute through DefaultIDRef, and its read-only flag is refreshed from
    ''' that attribute. A default parameter with no matching attribute is recorded as removed.
    ''' Attributes that no parameter matched are recorded afterwards as missing.
    ''' </summary>
    Private Function ParameterCollection(ByVal in_parameters() As DranoTo.NorteVo.Parameter) As KNParameters
        Dim i As Int16
        Dim kPar As KNParameter
        Dim paraleter As New KNParameters()
        paraleter.Node = Me
        Me.m_mismachingDefParams = New ArrayList()
        Me.m_missingDefParams = New ArrayList()
        Me.m_removedDefParams = New ArrayList()

        Try
            Dim matchedParams As New ArrayList()
            For i = 0 To UBound(in_parameters)
                kPar = New KNParameter()
                kPar.Stub = in_parameters(i)
                If (kPar.IsDefault) And (Not Me.NodeType Is Nothing) And (Me.NodeType.DefaultParameters) IsNot Nothing Then
                    Dim bMatched As Boolean = False
                    Dim defParam As KNNodeTypeAttribute
                    For Each defParam In Me.NodeType.DefaultParameters
                        If (kPar.DefaultIDRef = defParam.attributeId) Then
                            matchedParams.Add(defParam.attributeId)
                            kPar.IsReadOnly = defParam.readonlyValue Or defParam.autonumber
                            bMatched = True
                            ' A name or unit that differs from the attribute counts as a mismatch.
                            ' The value checks below then do not run.
                            If (kPar.Unit <> defParam.unit) _
                               Or (kPar.Name <> defParam.attributeName) Then
                                Me.m_mismachingDefParams.Add(kPar.ID)
                                Exit For
                            End If
                            If defParam.autonumber Then
                                ' The expected value uses Me.ID with every "B" removed, as in
                                ' SyncSingleParam. A numeric result is normalised through
                                ' Double.Parse before comparing, so "007" is compared as "7".
                                Dim NodeID As String = Replace(Me.ID, "B", "")
                                Dim val As String = defParam.attributeValue
                                If (val.Contains("#")) Then
                                    val = val.Replace("#", NodeID)
                                Else
                                    val = val + NodeID
                                End If
                                If IsNumeric(val) Then
                                    Try
                                        val = Double.Parse(val).ToString()
                                    Catch ex As Exception

                                    End Try
                                End If
                                If val <> kPar.Value Then
                                    Me.m_mismachingDefParams.Add(kPar.ID)
                                    Exit For
                                End If
                            ElseIf (defParam.readonlyValue And Not defParam.autonumber) AndAlso (defParam.attributeValue <> kPar.Value) Then
                                Me.m_mismachingDefParams.Add(kPar.ID)
                            End If

                            Exit For
                        End If
                    Next
                    If Not bMatched Then
                        Me.m_removedDefParams.Add(kPar.ID)
                    End If

                End If
                paraleter.Add(kPar)
            Next
            ' Any exception, including one from a missing array or a type without default
            ' parameters, is caught below. The parameters gathered up to that point are still
            ' returned.
            If matchedParams.Count < Me.NodeType.DefaultParameters.Count Then
                Dim defParam As KNNodeTypeAttribute
                For Each defParam In Me.NodeType.DefaultParameters
                    If matchedParams.IndexOf(defParam.attributeId) < 0 Then
                        ' this default param is missing, we should add it

                        Me.m_missingDefParams.Add(defParam.attributeId)
                    End If
                Next
            End If
        Catch e As Exception

        End Try
        ParameterCollection = paraleter

    End Function
    ''' <summary>
    ''' Returns Nothing for an empty collection, so the stub's parameters stay unset.
    ''' </summary>
    Private Function ParameterArray(ByVal in_para As KNParameters) As DranoTo.NorteVo.Parameter()
        Dim i As Int16
        Dim paraArray(0) As DranoTo.NorteVo.Parameter
        If 0 < in_para.Count Then
            ReDim paraArray(in_para.Count - 1)
            For i = 0 To in_para.Count - 1
                paraArray(i) = in_para.Item(i).Stub
            Next
            ParameterArray = paraArray
        Else
            ParameterArray = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns this node's parameters, not in_node's, whose counterpart in in_node differs in name,
    ''' value or unit, or is missing. When the type parses text and the display text changed,
    ''' in_node's text is first matched against this node's parameters through KNString and compared
    ''' as well. A parameter found by both passes appears twice.
    ''' </summary>
    Public Function GetChangedParameters(ByVal in_node As KNNode) As ArrayList
        Dim paras As New ArrayList()
        If Me.NodeType.ParseText Then
            If Me.DisplayText <> in_node.DisplayText Then
                Dim knString = New KNString()
                knString.ParametersSet = Me.Parameters
                knString.ParameterString = in_node.DisplayText
                Dim mathchedParas As KNParameters = knString.ParametersSet
                GetChangedParameters(mathchedParas, paras)
            End If
        End If
        GetChangedParameters(in_node.Parameters, paras)

        Return (paras)
    End Function
    Private Function GetChangedParameters(ByVal in_para As KNParameters, ByVal out_paras As ArrayList) As ArrayList
        For Each kPar As KNParameter In Me.Parameters
            Dim matched As KNParameter = in_para.Item(kPar.ID)
            If Not matched Is Nothing Then
                If (kPar.Name <> matched.Name) _
                   Or (kPar.Value <> matched.Value) _
                   Or (kPar.Unit <> matched.Unit) Then
                    out_paras.Add(kPar)
                End If
            Else
                out_paras.Add(kPar)
            End If
        Next
        Return out_paras
    End Function

    ''' <summary>
    ''' Any change inside the current parameter collection makes the cached condition result stale.
    ''' </summary>
    Private Sub m_parameters_AfterChange(ByVal para As KNParameter) Handles m_parameters.AfterChange
        m_satisfiedValid = False
    End Sub

    ''' <summary>
    ''' Sets TransferName to the parameter's name. When the design map finds another node that owns
    ''' a parameter with the same ID, the name is qualified with that node's short text, e.g.
    ''' "Pump.Flow". If that is longer than NameMaxLength, the owner's ID is used instead, and the
    ''' result is cut to fit. Returns True only when the name was qualified.
    ''' </summary>
    Public Function RenameParameterForTransfer(ByVal designMap As KNDesignMap, ByVal param As KNParameter) As Boolean
        Dim currNode As KNDesignMapNode = designMap.Nodes.Item(Me.ID)
        If (currNode Is Nothing) Then
            Return False
        End If
        If param Is Nothing Then
            Return False
        ElseIf param.Name Is Nothing Then
            Return False
        End If
        param.TransferName = param.Name

        Dim ownerNode As KNDesignMapNode = designMap.GetParameterOwner(param, currNode, Nothing)
        If Not ownerNode Is Nothing Then
            Dim ownerParam As KNParameter = ownerNode.KNNode.Parameters.Item((param.ID))
            If Not ownerParam Is Nothing Then
                'Resolve duplicate param name
                param.TransferName = String.Format("{0}.{1}", ownerNode.KNNode.ShortText, ownerParam.Name)
                If param.TransferName.Length > param.NameMaxLength Then
                    param.TransferName = String.Format("{0}.{1}", ownerNode.KNNode.ID, ownerParam.Name)
                    If param.TransferName.Length > param.NameMaxLength Then
                        param.TransferName = param.TransferName.Substring(0, param.NameMaxLength)
                    End If
                End If
                Return True
            End If

        End If
        Return False
    End Function


End Class
