''' <summary>
''' Keeps an in-memory registry of action objects and caches which actions are attached to link
''' types, block types and statuses, reading through g_client() on demand. Construction and Reload
''' query the legacy object types. For each one of type "Action", they load an implementation by
''' class name from the assemblies in the Actions folder, give it its setup data and keep it in
''' m_actions. Attachments are cached per link type ID in m_linkTypeActions and per keyword in
''' m_keywordActions, under keys ending in "_block" or "_status". The add and remove methods call
''' the server first and then adjust or drop the matching cache entry. GetActionAnswers and
''' ShowActionAnswers walk a list of actions in the order each action chooses through GetNext.
''' </summary>
Public Class Actions

    Private m_actions As New ArrayList
    Private m_linkTypeActions As New Hashtable
    Private m_keywordActions As New Hashtable

    Public Sub New()
        MyBase.New()

        Init()

    End Sub

    ''' <summary>
    ''' Rebuilds all three collections, so Reload discards cached link and keyword attachments as
    ''' well as loaded actions. Any exception is swallowed, keeping whatever actions were added
    ''' before it.
    ''' </summary>
    Private Sub Init()
        Try
            m_actions = New ArrayList
            m_linkTypeActions = New Hashtable
            m_keywordActions = New Hashtable

            Dim legacyTypes() As KNLegacyObjectType = g_client().GetLegacyObjectTypes()
            Dim i As Integer
            ' UBound on a Nothing array throws, which ends up in the catch and leaves the registry
            ' empty.
            For i = 0 To UBound(legacyTypes)
                If "Action" = legacyTypes(i).Type Then
                    AddActionByType(legacyTypes(i))
                End If
            Next
        Catch ex As System.Exception

        End Try
    End Sub

    Public Sub Reload()
        Init()
    End Sub

    Private Function SetupAction(ByVal in_className As String) As Action
        ' The two stored KNQAAction class names are rewritten to KNAction class names before the
        ' assemblies are searched.
        If in_className = "KNQAAction.ActionQuestionAnswer" Then
            in_className = "KNAction.KNQAAction"
        End If
        If in_className = "KNQAAction.ActionECOForm" Then
            in_className = "KNAction.KNECOSample"
        End If
        Dim act As Action
        Dim fn As String
        Dim allfn As String
        Dim fls() As String
        allfn = KNSystem.GetEvsatorPath
        ' Each file in the Actions subfolder is tried in directory order, and the first assembly
        ' that can create the named type wins. Files that fail to load or cast are skipped, and
        ' Nothing is returned when no file matches.
        fls = System.IO.Directory.GetFiles(allfn + "\Actions")
        Dim i As Integer
        For i = 0 To fls.Length - 1
            fn = fls(i)
            Try
                ' CreateInstance gives Nothing when the assembly lacks the type, so the loop moves
                ' on to the next file.
                act = CType(System.Reflection.Assembly.LoadFrom(fn).CreateInstance(in_className), Action)
                If Not act Is Nothing Then
                    Return act
                End If
            Catch ex As Exception
                'try next assembly
            End Try
        Next
        Return Nothing
    End Function

    Private Sub AddActionByType(ByVal in_legacyType As KNLegacyObjectType)
        ' On Error Resume Next
        Dim act As Action = SetupAction(in_legacyType.ClassName)
        ' Types whose class cannot be found are left out of m_actions without any message.
        If Not act Is Nothing Then
            Dim setupData As String = GetSetupData(in_legacyType)
            act.SetLegacyObjectType(in_legacyType, setupData)
            m_actions.Add(act)
        End If
        act = Nothing
    End Sub

    Public Function AddAction(ByVal in_legacyObjectType As KNLegacyObjectType, ByVal in_setupData As String) As Action
        If in_legacyObjectType.Type <> "Action" Then
            in_legacyObjectType.Type = "Action"
        End If
        ' The object returned by the server replaces the argument, so its ID is used for the setup
        ' data and the class lookup below.
        in_legacyObjectType = CType(g_client().AddLegacyObjectType(in_legacyObjectType), KNLegacyObjectType)
        ' Setup data is stored only when it is non-empty. The new action is not yet in m_actions
        ' at this point, so SetSetupData only stores it on the server. The action object receives
        ' the data just below.
        If Not in_legacyObjectType Is Nothing And in_setupData <> "" Then
            SetSetupData(in_legacyObjectType, in_setupData)
        End If
        ' On Error Resume Next

        Dim act As Action = SetupAction(in_legacyObjectType.ClassName)
        If Not act Is Nothing Then
            act.SetLegacyObjectType(in_legacyObjectType, in_setupData)
            m_actions.Add(act)
        End If
        Return act
    End Function

    Public Sub AddActionForLink(ByVal in_linkType As KNLinkType, ByVal in_eventType As String, ByVal in_action As Action)
        Dim resultLinkAction As KNLinkAction = g_client().AddLinkAction(in_linkType.ID, in_action.GetLegacyObjectType.ID, in_eventType)
        ' The new link action is appended only if this link type's list is already cached.
        ' Otherwise the next GetActionsForLink reads it from the server.
        If Not resultLinkAction Is Nothing Then
            Dim action_array As ArrayList = CType(m_linkTypeActions.Item(in_linkType.ID), ArrayList)
            If Not action_array Is Nothing Then
                action_array.Add(resultLinkAction)
            End If
        End If
    End Sub
    Public Sub AddActionForNodeType(ByVal in_nodeTypeId As String, ByVal in_eventType As String, ByVal in_action As Action)
        ' On Error Resume Next
        If g_client().AddKeywordAction(in_nodeTypeId, in_action.GetLegacyObjectType.ID, in_eventType) = True Then
            ' The cached block list is dropped and rebuilt at once. GetKeywordActions picks its
            ' cache key from in_eventType, not from which add method was called.
            m_keywordActions.Remove(in_nodeTypeId + "_block")
            GetKeywordActions(in_nodeTypeId, in_eventType)
        Else
            KNMsgBox("OperationFailed")
        End If
    End Sub
    Public Sub AddActionForStatus(ByVal in_status As String, ByVal in_eventType As String, ByVal in_action As Action)
        ' On Error Resume Next
        If g_client().AddKeywordAction(in_status, in_action.GetLegacyObjectType.ID, in_eventType) = True Then
            ' As with node types, the rebuild's cache key depends on in_eventType: "OnSet" fills
            ' the _status entry.
            m_keywordActions.Remove(in_status + "_status")
            GetKeywordActions(in_status, in_eventType)
        Else
            KNMsgBox("OperationFailed")
        End If
    End Sub

    Public Function GetAction(ByVal in_actionName As String) As Action
        Dim act As Action
        For Each act In m_actions
            ' If several actions share a name, the first one loaded wins.
            If act.GetLegacyObjectType.Name = in_actionName And act.GetLegacyObjectType.Type = "Action" Then
                Return act
            End If
        Next
        Return Nothing
    End Function

    Public Function GetActionAnswers(ByVal in_actions As ArrayList, ByVal in_designMap As KNDesignMap, ByVal in_from As String, ByVal in_to As String) As ArrayList
        'execute the action list and return answers
        Dim answerset As New ArrayList
        If in_actions Is Nothing Then
            Return answerset
        End If
        ' An empty list gives bounds of -1, so these arrays are empty and the loop below never
        ' runs.
        Dim name_list(in_actions.Count - 1) As String
        Dim index As Integer = 0
        Dim act As Action
        For Each act In in_actions
            name_list(index) = act.GetDisplayName
            index = index + 1
        Next
        Dim action_answer_list(in_actions.Count - 1) As ActionAnswer
        Dim answer As ActionAnswer
        index = 0
        ' Execution is not sequential. Each action's GetNext gives the index to run next, and the
        ' loop ends once that index reaches Count. A revisited action gets back the answer it
        ' produced earlier. Example: with actions A, B and C and GetNext returning 1, 0, 1, 2, 3,
        ' the run order is A, B, A again with its saved answer, B, then C.
        While index < in_actions.Count
            answer = Nothing
            'get next action
            act = CType(in_actions(index), Action)
            'send existing answer, if any, to action
            ' On Error Resume Next
            answer = action_answer_list(index)

            If answer Is Nothing Then
                ' On the first visit an action gets a blank answer instead of Nothing.
                answer = New ActionAnswer
                answer.Answer = ""
            End If
            act.SetActionAnswer(answer)
            act.SetNavigation(name_list)
            'execute action
            act.ExecuteAction(in_designMap, in_from, in_to)

            answer = act.GetActionAnswer
            ' Every collected answer has its DesignNodeID reset to "KNDB0", whatever the action
            ' set.
            answer.DesignNodeID = "KNDB0"
            action_answer_list(index) = answer
            index = act.GetNext
        End While
        For index = 0 To in_actions.Count - 1
            ' Actions that were never reached leave a Nothing slot and are omitted, so the result
            ' can be shorter than in_actions and lose positional alignment with it.
            If Not action_answer_list(index) Is Nothing Then answerset.Add(action_answer_list(index))
        Next

        Return answerset
    End Function

    Public Function GetActionByID(ByVal in_ID As String) As Action
        Dim act As Action
        Dim retValue As Action = Nothing
        For Each act In m_actions
            If act.GetLegacyObjectType.ID = in_ID Then
                retValue = act
                Exit For
            End If
        Next
        Return retValue
    End Function

    Public Function GetActionsForLink(ByVal in_linkType As KNLinkType, ByVal in_eventType As String) As ArrayList
        Try

            'read from database
            Dim linkActions As ArrayList = CType(m_linkTypeActions.Item(in_linkType.ID), ArrayList)
            If linkActions Is Nothing Then
                'create arraylist from database information
                linkActions = New ArrayList
                Dim resultLinkActions() As KNLinkAction = g_client().GetActionsForLinkType(in_linkType.ID)
                ' When the server returns Nothing, the empty list is not cached, so the server is
                ' asked again on the next call.
                If Not (resultLinkActions Is Nothing) Then
                    Dim i As Integer
                    For i = 0 To UBound(resultLinkActions)
                        linkActions.Add(resultLinkActions(i))
                    Next i
                    If in_linkType Is Nothing = False Then
                        m_linkTypeActions(in_linkType.ID) = linkActions
                    End If
                End If
            End If
            ' The cache holds every event type for the link type, and filtering by event happens
            ' on each call.
            Return CreateActionFromLinkAction(linkActions, in_eventType)
        Catch ex As Exception

        End Try
        ' Any exception, including one from a Nothing link type, yields Nothing rather than an
        ' empty list.
        Return Nothing
    End Function

    Private Function CreateActionFromLinkAction(ByVal in_linkAction As ArrayList, ByVal in_eventType As String) As ArrayList
        'create action objects based on the types in the knlinkaction array
        Dim action_list As New ArrayList
        If in_linkAction Is Nothing Then
            Return action_list
        End If
        'actions are stored by type in database, setup of each action is also stored and created for each instance here
        Dim action_type As KNLinkAction
        Dim act As Action
        For Each action_type In in_linkAction
            ' On Error Resume Next
            If action_type.EventType = in_eventType Then
                act = Me.GetAction(action_type.ActionName)
                If Not act Is Nothing Then
                    action_list.Add(act)
                Else
                    KNMsgBox("NotInstalled", action_type.ClassName)
                End If
            End If
        Next

        Return action_list
    End Function

    Public Function GetActionsForStatus(ByVal in_statusName As String, ByVal in_eventTypeName As String) As ArrayList
        Return GetKeywordActions(in_statusName, in_eventTypeName)
    End Function

    Public Function GetActionsForNode(ByVal in_nodeTypeName As String, ByVal in_eventTypeName As String) As ArrayList
        Return GetKeywordActions(in_nodeTypeName, in_eventTypeName)
    End Function
    Public Function GetKeywordActions(ByVal in_keywordId As String, ByVal in_eventType As String) As ArrayList
        Try

            'read from database if not in memory
            Dim isStatus As Object = "OnSet" = in_eventType
            Dim savedIndex As String = in_keywordId + "_block"
            If isStatus Then savedIndex = in_keywordId + "_status"
            Dim nodeActions As ArrayList = CType(m_keywordActions.Item(savedIndex), ArrayList)
            If nodeActions Is Nothing Then
                'get from database
                nodeActions = New ArrayList
                Dim resultNodetypeActions() As KNLinkAction
                If isStatus Then
                    resultNodetypeActions = g_client().GetActionsForStatus(in_keywordId)
                Else
                    resultNodetypeActions = g_client().GetActionsForBlockType(in_keywordId)
                End If
                If Not (resultNodetypeActions Is Nothing) Then
                    Dim i As Integer
                    For i = LBound(resultNodetypeActions) To UBound(resultNodetypeActions)
                        nodeActions.Add(resultNodetypeActions(i))
                    Next i
                End If
                'save info in memory
                m_keywordActions.Item(savedIndex) = nodeActions
            End If

            Return CreateActionFromLinkAction(nodeActions, in_eventType)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function GetAllActions() As ArrayList
        Return m_actions
    End Function

    Public Function RemoveActionForLink(ByVal in_linkType As KNLinkType, ByVal in_eventType As String, ByVal in_action As Action) As Boolean
        Dim value As Boolean = g_client().RemoveLinkAction(in_linkType.ID, in_action.GetLegacyObjectType.ID, in_eventType)
        If value Then
            Dim action_array As ArrayList = CType(m_linkTypeActions.Item(in_linkType.ID), ArrayList)
            ' The server call identifies the action by ID, but the cached entry is matched by
            ' action name plus event type.
            If Not action_array Is Nothing Then RemoveNameFromList(action_array, in_action.GetLegacyObjectType.Name + "_" + in_eventType)
        End If
        Return value
    End Function

    Private Sub RemoveNameFromList(ByVal in_arr As ArrayList, ByVal in_name As String)
        Dim act As KNLinkAction
        For Each act In in_arr
            ' Exit For leaves act on the element whose ActionName_EventType key matches, and that
            ' element is then removed from the cached list.
            If act.ActionName + "_" + act.EventType = in_name Then Exit For
        Next
        in_arr.Remove(act)
    End Sub

    Private Function GetNameFromList(ByVal in_arr As ArrayList, ByVal in_name As String) As KNLinkAction
        Dim act As KNLinkAction
        For Each act In in_arr
            ' Uses the same ActionName_EventType key as RemoveNameFromList and returns Nothing
            ' when no entry has it.
            If act.ActionName + "_" + act.EventType = in_name Then
                Return act
            End If
        Next
        Return Nothing
    End Function

    Public Function RemoveActionForNodeType(ByVal in_nodeType As String, ByVal in_eventType As String, ByVal in_action As Action) As Boolean
        ' A Nothing action counts as success and the server is not called.
        If Not in_action Is Nothing Then
            Dim value As Boolean = g_client().RemoveKeywordAction(in_nodeType, in_action.GetLegacyObjectType.ID, in_eventType)
            If value Then
                ' Only the _block cache entry is adjusted, the same key that AddActionForNodeType
                ' clears.
                Dim action_array As ArrayList = CType(m_keywordActions.Item(in_nodeType + "_block"), ArrayList)
                If Not action_array Is Nothing Then RemoveNameFromList(action_array, in_action.GetLegacyObjectType.Name + "_" + in_eventType)
            End If
            Return value
        Else
            Return True
        End If
    End Function
    Public Function RemoveActionForStatus(ByVal in_status As String, ByVal in_eventType As String, ByVal in_action As Action) As Boolean
        If Not in_action Is Nothing Then
            Dim value As Boolean = g_client().RemoveKeywordAction(in_status, in_action.GetLegacyObjectType.ID, in_eventType)
            If value Then
                ' Only the _status cache entry is adjusted, the key that OnSet lookups fill.
                Dim action_array As ArrayList = CType(m_keywordActions.Item(in_status + "_status"), ArrayList)
                If Not action_array Is Nothing Then RemoveNameFromList(action_array, in_action.GetLegacyObjectType.Name + "_" + in_eventType)
            End If
            Return value
        Else
            Return True
        End If

    End Function


    Public Function GetSetupData(ByVal in_legacyObjectType As KNLegacyObjectType) As String
        Return g_client().GetActionData(in_legacyObjectType.ID)

    End Function

    Public Function SetSetupData(ByVal in_legacyObjectType As KNLegacyObjectType, ByVal in_setupData As String) As Boolean
        Dim result As Boolean = True
        ' Setup data can be stored only through a non-local client. On success, the already-loaded
        ' action is reconfigured with it. The result is False when the client is local or no
        ' loaded action has the ID.
        If Not g_client.IsLocal Then
            If g_client().SetActionData(in_legacyObjectType.ID, in_setupData) Then
                Dim act As Action = Me.GetActionByID(in_legacyObjectType.ID)
                If Not act Is Nothing Then
                    act.SetLegacyObjectType(in_legacyObjectType, in_setupData)
                Else
                    result = False
                End If

            End If
        Else
            KNMsgBox("functionNotSupported")
            result = False
        End If
        Return result
    End Function

    Public Function GetSetupDataList(ByVal in_legacyObjectType As KNLegacyObjectType) As KNLegacyObjectSetupItem()
        Dim setup_data() As KNLegacyObjectSetupItem
        setup_data = g_client.GetActionDataList(in_legacyObjectType.ID)

        Return setup_data
    End Function

    Public Function AddLegacyObjectType(ByVal in_legacyObjectType As KNLegacyObjectType, ByVal in_setupData() As KNLegacyObjectSetupItem) As Boolean
        Dim retValue As Boolean = True

        ' The type returned by the server replaces the argument, so its ID is used for the setup
        ' items. A Nothing return or a failed store shows functionNotSupported and returns False.
        ' Unlike AddAction, no Action object is loaded into m_actions.
        in_legacyObjectType = CType(g_client.AddLegacyObjectType(in_legacyObjectType), KNLegacyObjectType)
        If in_legacyObjectType Is Nothing OrElse Not g_client.SetActionDataList(in_legacyObjectType.ID, in_setupData) Then
            KNMsgBox("functionNotSupported")
            retValue = False
        End If

        Return retValue
    End Function

    Public Function UpdateLegacyObjectType(ByVal in_legacyObjectType As KNLegacyObjectType, ByVal in_setupData() As KNLegacyObjectSetupItem) As Boolean
        Dim retValue As Boolean = True

        If Not g_client.UpdateLegacyObjectType(in_legacyObjectType, in_setupData) Then
            KNMsgBox("functionNotSupported")
            retValue = False
        End If

        Return retValue
    End Function

    Public Function RemoveLegacyObjectType(ByVal in_legacyObjectType As KNLegacyObjectType) As Object
        ' The outcome of the server call is discarded, and the function returns Nothing every
        ' time.
        g_client.RemoveLegacyObjectType(in_legacyObjectType)
        Return Nothing
    End Function

    Public Sub ShowActionAnswers(ByVal in_actionAnswers As ArrayList, ByVal in_from As String, ByVal in_to As String)
        Dim action_answer As ActionAnswer
        If Not in_actionAnswers Is Nothing Then
            Dim actionArray(in_actionAnswers.Count - 1) As Action
            Dim index As Integer = 0
            For Each action_answer In in_actionAnswers
                ' Each answer's LegacyObjectTypeID is resolved through g_actions rather than Me.
                actionArray(index) = g_actions.GetActionByID(action_answer.LegacyObjectTypeID)
                index = index + 1
            Next
            Dim name_list(in_actionAnswers.Count - 1) As String
            For index = 0 To in_actionAnswers.Count - 1
                name_list(index) = actionArray(index).GetDisplayName
            Next
            index = 0
            ' Uses the same GetNext-driven navigation as GetActionAnswers, but replays stored
            ' answers through ShowResult instead of executing. The loop ends when GetNext returns
            ' an index past the last slot.
            While index <= UBound(actionArray)
                action_answer = CType(in_actionAnswers.Item(index), ActionAnswer)
                actionArray(index).SetActionAnswer(action_answer)
                actionArray(index).SetNavigation(name_list)
                actionArray(index).ShowResult(in_from, in_to)
                index = actionArray(index).GetNext
            End While
        End If
    End Sub


End Class
