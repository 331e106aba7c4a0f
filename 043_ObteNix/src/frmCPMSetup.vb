''' <summary>
''' Lets the user decide, before a design map is used, which parameter values to keep or clear and
''' which nodes' links to legacy documents to keep or break. Setting Designmap fills four list
''' boxes, each mirrored by an ArrayList at the same indices, and the move buttons shift entries
''' between the keep/prompt pair or the keep/break pair, refreshing button states after each move.
''' OK clears every prompted parameter, then empties parameters taken from other nodes whose
''' resolved source is empty, then breaks the chosen links, versioning each changed node, while
''' Cancel only sets the result. The caller reads Result after the form hides: Ok, Cancel, or No
''' when there was nothing to set up.
''' </summary>
Public Class frmCPMSetup

    ''' <summary>
    ''' Outcome read by the caller through Result: No when SetupForm finds nothing to show, Ok after
    ''' cmdOK applies changes, Cancel from cmdCancel.
    ''' </summary>
    Private m_result As MsgBoxResult
    Private m_Designmap As DranoTo.KNDesignMap
    ''' <summary>
    ''' Each of these four lists is kept index-aligned with the list box of the same name, so a list
    ''' box SelectedIndex fetches the matching parameter or design map node directly; every move
    ''' updates both sides together.
    ''' </summary>
    Private m_KeepValue As New ArrayList
    Private m_KeepLink As New ArrayList
    Private m_PromptValue As New ArrayList
    Private m_BreakLink As New ArrayList

    Public ReadOnly Property Result() As MsgBoxResult
        Get
            Result = m_result
        End Get
    End Property

    Public Property Designmap() As DranoTo.KNDesignMap
        Get
            Designmap = m_Designmap
        End Get
        Set(ByVal Value As DranoTo.KNDesignMap)
            m_Designmap = Value
            ' Assigning a map rebuilds all lists, tabs and buttons at once, and may hide the form
            ' straight away with Result No.
            SetupForm(m_Designmap)
        End Set
    End Property

    ''' <summary>
    ''' Sorts the map's own parameters into those with a value, kept by default, and those without,
    ''' prompted by default. Nodes with a legacy object are listed as links to keep, and the tabs
    ''' and buttons are enabled to match. Both break lists start empty on each call.
    ''' </summary>
    Private Sub SetupForm(ByVal in_Designmap As DranoTo.KNDesignMap)
        Dim onode As DranoTo.KNNode
        Dim odesignmapnode As DranoTo.KNDesignMapNode
        Dim oparameter As DranoTo.KNParameter
        Dim idslist As New ArrayList
        ' Header
        '
        Text = "CPM " + in_Designmap.Name + " Setup"
        ' Clear
        lstKeepValue.Items.Clear()
        lstKeepLink.Items.Clear()
        lstPromptValue.Items.Clear()
        lstBreakLink.Items.Clear()
        ' Clear Control Arrays
        m_KeepValue.Clear()
        m_KeepLink.Clear()
        m_PromptValue.Clear()
        m_BreakLink.Clear()
        ' Variables
        Dim index As Integer
        ' Set Tab
        For Each odesignmapnode In in_Designmap.Nodes
            onode = odesignmapnode.KNNode
            For Each oparameter In onode.Parameters
                ' Parameters taken from other nodes are skipped because their values come from the
                ' source parameter. idslist spans the whole map, so a shared ID on two nodes is
                ' listed once, as OK clears it on every node.
                If Not odesignmapnode.IsParameterFromOtherNode(oparameter) _
                        And Not idslist.Contains(oparameter.ID) Then
                    idslist.Add(oparameter.ID)
                    If oparameter.Value <> "" Then
                        ' Items.Add returns the new row's position; inserting at that same
                        ' position keeps m_KeepValue aligned with the list box.
                        index = lstKeepValue.Items.Add(oparameter)
                        m_KeepValue.Insert(index, oparameter)
                    Else
                        index = lstPromptValue.Items.Add(oparameter)
                        m_PromptValue.Insert(index, oparameter)
                    End If
                End If
            Next
            ' Set up links 
            If Not odesignmapnode.LegacyObject Is Nothing Then
                m_KeepLink.Add(odesignmapnode)
                lstKeepLink.Items.Add(odesignmapnode.KNNode.ShortText + "<-" + odesignmapnode.LegacyObject.Document.Name)
            End If
        Next
        ' Set up buttons
        If m_KeepValue.Count + m_PromptValue.Count > 0 Then
            TabSetUp.TabPages(0).Enabled = True
        Else
            TabSetUp.TabPages(0).Enabled = False
        End If
        If m_KeepLink.Count > 0 Then
            TabSetUp.TabPages(1).Enabled = True
        Else
            TabSetUp.TabPages(1).Enabled = False
        End If
        ' Set Parameters and Link Buttons
        If Not TabSetUp.TabPages(0).Enabled And Not TabSetUp.TabPages(1).Enabled Then
            m_result = MsgBoxResult.No
            Hide()
        ElseIf TabSetUp.TabPages(0).Enabled And Not TabSetUp.TabPages(1).Enabled Then
            cmdOK.Enabled = True
            cmdCancel.Enabled = True
            cmdNext.Enabled = False
            cmdPrev.Enabled = False
        End If
        ' Set Buttons
        SetParametersButton()
        SetLinksButton()
    End Sub

    ''' <summary>
    ''' Enables the four value-move buttons from the current lists and selection. A kept parameter
    ''' whose referred reference carries an IDS tag cannot be sent to prompt on its own, and a
    ''' prompted parameter whose referred value is empty cannot be moved back to keep. Prompt All is
    ''' enabled when at least one kept parameter is not an extract parameter, but it then moves
    ''' every row.
    ''' </summary>
    Private Sub SetParametersButton()
        ' Set block
        ' Prompt Any
        Dim block As Boolean = False
        Dim oparameter As DranoTo.KNParameter
        For Each oparameter In m_KeepValue
            If Not isExtractParameter(oparameter) Then
                block = True
                Exit For
            End If
        Next
        cmd2PromptValueAll.Enabled = block
        ' Prompt One
        cmd2PromptValue.Enabled = (Not lstKeepValue.SelectedItem Is Nothing _
            AndAlso Not isExtractParameter(m_KeepValue.Item(lstKeepValue.SelectedIndex)))
        ' Keep Selected
        cmd2KeepValue.Enabled = (Not lstPromptValue.SelectedItem Is Nothing _
            AndAlso Not isEmptyParameter(m_PromptValue.Item(lstPromptValue.SelectedIndex)))
        ' Keep all
        block = False
        ' Keep All is enabled when at least one prompted parameter is not empty.
        For Each oparameter In m_PromptValue
            If Not isEmptyParameter(oparameter) Then
                block = True
                Exit For
            End If
        Next
        cmd2KeepValueAll.Enabled = block
    End Sub
    '
    ' Extract parameters are parameters that have reference = @@[IDS=XYZ][Index=XX]
    ' and the parameter in the prompt dialog is myparameter = @@[Index=xxx]
    ' (the referred parameter has a tag with a IDS Key.
    ' In this case the index will resolve to the parameter with the index in the prompt dialow.
    '
    Private Function isExtractParameter(ByVal in_parameter As DranoTo.KNParameter) As Boolean
        ' The IDS tag is read from the Reference of the parameter that GetReferredParameter
        ' returns, not from in_parameter's own Reference; any non-empty tag value counts.
        Dim tag As String = GetTag(in_parameter.GetReferredParameter(Nothing).Reference, "IDS")
        If tag <> "" Then
            isExtractParameter = True
        Else
            isExtractParameter = False
        End If
    End Function

    ' Is a parameter empty
    Private Function isEmptyParameter(ByVal in_parameter As DranoTo.KNParameter) As Boolean
        ' As in isExtractParameter, the value tested is that of the parameter returned by
        ' GetReferredParameter(Nothing), not in_parameter.Value.
        If in_parameter.GetReferredParameter(Nothing).Value = "" Then
            isEmptyParameter = True
        Else
            isEmptyParameter = False
        End If
    End Function

    ''' <summary>
    ''' Break buttons depend on the keep list and keep buttons on the break list; the single-item
    ''' buttons also need a selection in their source list.
    ''' </summary>
    Private Sub SetLinksButton()
        cmd2BreakLinkAll.Enabled = lstKeepLink.Items.Count > 0
        cmd2BreakLink.Enabled = lstKeepLink.SelectedItem IsNot Nothing
        cmd2KeepLink.Enabled = lstBreakLink.SelectedItem IsNot Nothing
        cmd2KeepLinkAll.Enabled = lstBreakLink.Items.Count > 0
    End Sub

    ''' <summary>
    ''' Applies the choices in three passes in this order: clear prompted parameters, empty
    ''' parameters whose source is empty, then break links. Result is set to Ok and the form hidden
    ''' only after all three finish.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Object Variables
        Dim onode As DranoTo.KNNode
        Dim onodes As DranoTo.KNParameters
        Dim odesignmapnode As DranoTo.KNDesignMapNode
        Dim oparameter As DranoTo.KNParameter
        ' Strings
        Dim strinput As String
        ' Integer
        Dim i As Integer
        '
        ' Change parameters
        '
        For i = 0 To m_PromptValue.Count - 1
            ' Each prompted entry is matched by ID against every parameter of every node, so the
            ' map is scanned once per prompted entry. Nodes whose KNNode is Nothing are skipped
            ' here and in the consistency pass.
            For Each odesignmapnode In m_Designmap.Nodes
                onode = odesignmapnode.KNNode
                If Not onode Is Nothing Then
                    For Each oparameter In onode.Parameters
                        ' Check same parameter
                        If oparameter.ID = CType(m_PromptValue(i), DranoTo.KNParameter).ID Then
                            ' We have a parameter
                            strinput = oparameter.Reference
                            ' Delete IDS only if there is one
                            If strinput.Length > 0 Then
                                ' Check for IDS, otherwise only clear if there is an index!!
                                If GetTag(strinput, "IDS") <> "" OrElse GetTag(strinput, "Index") <> "" Then
                                    ' Clear the tags
                                    strinput = SetTag(strinput, "Index", "")
                                    strinput = SetTag(strinput, "IDS", "")
                                    strinput = SetTag(strinput, "Prev", "")
                                    strinput = SetTag(strinput, "Next", "")
                                    strinput = SetTag(strinput, "EUnit", "")
                                    ' After the five SetTag calls, a reference
                                    ' "@@|IDS=XYZ|Index=3" becomes
                                    ' "@@|IDS=|INDEX=|PREV=|NEXT=|EUNIT=". Keys already present
                                    ' keep an empty KEY= segment and missing ones are appended, so
                                    ' GetTag then returns "" for each key.
                                    oparameter.Reference = strinput
                                End If
                            End If
                            ' Empty Value
                            oparameter.Value = ""
                            ' Set new version
                            onode.CreateNewVersion(False, New ArrayList)
                            ' CreateNewVersion runs once per matching parameter, so a node holding
                            ' several matches gets several versions; the design map node is
                            ' pointed at the latest revision each time.
                            odesignmapnode.Revision = onode.LatestRevision
                        End If
                    Next
                End If
            Next
        Next
        '
        ' Change consistency
        '
        onodes = m_Designmap.GetAllParameters
        ' Variables
        Dim odesignmapparameter As DranoTo.KNParameter
        Dim oreferredparameter As DranoTo.KNParameter
        ' For parameters that take their value from another node, the map-wide entry with the same
        ' ID is followed through its ReferenceID chain. If the end of that chain has an empty
        ' value, the dependent value is emptied too and the node versioned. onodes is fetched
        ' after the prompt pass has run.
        For Each odesignmapnode In m_Designmap.Nodes
            onode = odesignmapnode.KNNode
            If Not onode Is Nothing Then
                For Each oparameter In onode.Parameters
                    ' if Reference = @@[IDS=XYZ] or reference to @[IDS=XYZ]
                    If odesignmapnode.IsParameterFromOtherNode(oparameter) Then
                        odesignmapparameter = onodes.Item(oparameter.ID)
                        If Not odesignmapparameter Is Nothing AndAlso odesignmapparameter.ReferenceID <> "" Then
                            ' referred parameter is empty
                            oreferredparameter = GetReferredParameter(odesignmapparameter, onodes)
                            ' A Nothing result from the chain, or a non-empty source value, leaves
                            ' the parameter unchanged.
                            If oreferredparameter IsNot Nothing AndAlso oreferredparameter.Value = "" Then
                                oparameter.Value = ""       ' Update value
                                onode.CreateNewVersion(False, New ArrayList)
                                odesignmapnode.Revision = onode.LatestRevision
                            End If
                        End If
                    End If
                Next
            End If
        Next
        '
        ' Break links
        '
        For i = 0 To m_BreakLink.Count - 1
            ' Only nodes moved to the break list are unlinked; nodes still in m_KeepLink are left
            ' alone.
            odesignmapnode = m_BreakLink.Item(i)
            odesignmapnode.BreakLinkToLegacyObject()
        Next
        m_result = MsgBoxResult.Ok
        Hide()
    End Sub

    ''' <summary>
    ''' Returns the value of the Key=value segment in a "|"-separated string, matching Key
    ''' case-insensitively as a prefix of the segment; when several segments match, the last one
    ''' wins. Example: GetTag("@@|IDS=XYZ|Index=3", "index") splits into "@@", "IDS=XYZ" and
    ''' "Index=3", matches the third and returns "3". An empty string or no match gives "", and a
    ''' matching segment without "=" is returned whole.
    ''' </summary>
    Private Function GetTag(ByRef in_tag As String, ByRef Key As String) As String
        Dim strtext() As String
        Dim i As Integer
        Dim ipos As Integer = -1
        Dim iseppos As Integer
        Dim strvalue As String
        ' If tag is blank, return blank
        If in_tag = "" Then
            GetTag = ""
            Exit Function
        End If
        ' Split
        strtext = Split(in_tag, "|")
        ' Find IDS
        For i = LBound(strtext) To UBound(strtext)
            If strtext(i).Length >= Key.Length Then
                If strtext(i).ToUpper.Substring(0, Key.Length) = Key.ToUpper Then
                    ipos = i
                End If
            End If
        Next
        ' Return IDS
        If ipos > -1 Then
            iseppos = strtext(ipos).IndexOf("=")
            strvalue = strtext(ipos).Substring(iseppos + 1)
            GetTag = strvalue
        Else
            GetTag = ""
        End If
    End Function

    ''' <summary>
    ''' Replaces the last segment whose start matches Key, case-insensitively, with KEY=NewValue, or
    ''' appends "|KEY=NewValue" if none matches; the key is always written upper-case. Because
    ''' in_tag is ByRef, the caller's variable is overwritten with the result as well. An empty
    ''' in_tag gives "|KEY=NewValue", e.g. SetTag("", "Index", "2") returns "|INDEX=2".
    ''' </summary>
    Private Function SetTag(ByRef in_tag As String, ByVal Key As String, ByRef NewValue As String) As String
        Dim strtext() As String
        Dim i As Integer
        Dim ipos As Integer = -1
        ' Change to UCase
        Key = UCase(Key)
        ' If tag is blank, append form and return
        If in_tag = "" Then
            in_tag = in_tag + "|" + Key + "=" + NewValue
            SetTag = in_tag
            Exit Function
        End If
        ' Split
        strtext = Split(in_tag, "|")
        ' Find String
        For i = LBound(strtext) To UBound(strtext)
            If strtext(i).Length >= Key.Length Then
                If strtext(i).ToUpper.Substring(0, Key.Length) = Key Then
                    ipos = i
                End If
            End If
        Next
        ' Return IDS
        If ipos > -1 Then
            strtext(ipos) = Key + "=" + NewValue
            in_tag = Join(strtext, "|")
        Else
            in_tag = in_tag + "|" + Key + "=" + NewValue
        End If
        SetTag = in_tag
    End Function

    ' Get Referenced parameter in a set 
    '
    Private Function GetReferredParameter(ByVal in_para As DranoTo.KNParameter, in_paras As DranoTo.KNParameters) As DranoTo.KNParameter
        ' Follows ReferenceID links through in_paras recursively until it reaches a parameter with
        ' no ReferenceID, then returns the in_paras entry with that parameter's ID. Example: if A
        ' refers to B and B refers to nothing, the call on A recurses with B and returns
        ' in_paras.Item(B.ID). A step that receives Nothing returns Nothing.
        If in_para Is Nothing Then
            Return Nothing
        Else
            GetReferredParameter = in_paras.Item(in_para.ID)
            If in_para.ReferenceID = "" Then
                Return GetReferredParameter
            Else
                Return GetReferredParameter(in_paras.Item(in_para.ReferenceID), in_paras)
            End If
        End If
    End Function

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        m_result = MsgBoxResult.Cancel
        Hide()
    End Sub

    Private Sub cmd2BreakLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2BreakLink.Click
        Keep2BreakLink(lstKeepLink.SelectedIndex)
        SetLinksButton()
    End Sub

    Private Sub Keep2BreakLink(ByVal index As Integer)
        Dim i = index
        ' ArrayList.Add returns the new last index, and the list box row is inserted at that same
        ' index so both lists stay aligned before the source row is removed from each.
        Dim arrayIndex As Integer = m_BreakLink.Add(m_KeepLink.Item(i))
        lstBreakLink.Items.Insert(arrayIndex, lstKeepLink.Items.Item(i))
        m_KeepLink.RemoveAt(i)
        lstKeepLink.Items.RemoveAt(i)
    End Sub

    Private Sub cmd2BreakLinkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2BreakLinkAll.Click
        Dim i As Integer
        ' The count is read once before the loop, and row 0 is moved each time because the list
        ' shrinks. With 3 rows the loop runs for i = 0, 1 and 2, and each pass moves the current
        ' first row.
        For i = 0 To lstKeepLink.Items.Count - 1
            Keep2BreakLink(0)
        Next
        SetLinksButton()
    End Sub

    Private Sub cmd2KeepLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2KeepLink.Click
        Break2Keep(lstBreakLink.SelectedIndex)
        SetLinksButton()
    End Sub

    ''' <summary>
    ''' Mirror of Keep2BreakLink: a returned link is appended, so it goes to the end of lstKeepLink
    ''' rather than back to its old position.
    ''' </summary>
    Private Sub Break2Keep(ByVal index As Integer)
        Dim i = index
        Dim arrayIndex As Integer = m_KeepLink.Add(m_BreakLink.Item(i))
        lstKeepLink.Items.Insert(arrayIndex, lstBreakLink.Items.Item(i))
        m_BreakLink.RemoveAt(i)
        lstBreakLink.Items.RemoveAt(i)
    End Sub

    Private Sub cmd2KeepLinkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2KeepLinkAll.Click
        Dim i As Integer
        ' Same pattern as cmd2BreakLinkAll_Click: a fixed count, always moving row 0.
        For i = 0 To lstBreakLink.Items.Count - 1
            Break2Keep(0)
        Next
        SetLinksButton()
    End Sub

    Private Sub cmd2PromptValue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2PromptValue.Click
        Keep2PromptValue(lstKeepValue.SelectedIndex)
        SetParametersButton()
    End Sub

    Private Sub Keep2PromptValue(ByVal index As Integer)
        Dim i As Integer = index
        ' The list box receives the parameter object itself, as in SetupForm, at the index
        ' ArrayList.Add returned, so lstPromptValue and m_PromptValue stay aligned.
        Dim arrayIndex As Integer = m_PromptValue.Add(m_KeepValue.Item(i))
        lstPromptValue.Items.Insert(arrayIndex, m_KeepValue.Item(i))
        m_KeepValue.RemoveAt(i)
        lstKeepValue.Items.RemoveAt(i)
    End Sub

    Private Sub cmd2PromptValueAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2PromptValueAll.Click
        Dim i As Integer
        ' Same pattern as cmd2BreakLinkAll_Click: the count is read once and row 0 is moved each
        ' time.
        For i = 0 To lstKeepValue.Items.Count - 1
            Keep2PromptValue(0)
        Next
        SetParametersButton()
    End Sub

    Private Sub cmd2KeepValue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2KeepValue.Click
        Prompt2Value(lstPromptValue.SelectedIndex)
        SetParametersButton()
    End Sub

    Private Sub Prompt2Value(ByVal index As Integer)
        Dim i As Integer = index
        ' Mirror of Keep2PromptValue: the parameter is appended to the end of both keep lists.
        Dim arrayIndex As Integer = m_KeepValue.Add(m_PromptValue.Item(i))
        lstKeepValue.Items.Insert(arrayIndex, m_PromptValue.Item(i))
        m_PromptValue.RemoveAt(i)
        lstPromptValue.Items.RemoveAt(i)
    End Sub

    Private Sub cmd2KeepValueAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd2KeepValueAll.Click
        Dim i As Integer
        ' Same fixed-count, row 0 pattern as the other move-all handlers.
        For i = 0 To lstPromptValue.Items.Count - 1
            Prompt2Value(0)
        Next
        SetParametersButton()
    End Sub

    Private Sub lstKeepValue_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstKeepValue.SelectedIndexChanged
        ' Selecting in one value list clears the selection in the other, so the buttons of only
        ' one direction depend on a selection at a time.
        If lstKeepValue.SelectedItem IsNot Nothing Then
            Dim aparameter As DranoTo.KNParameter = m_KeepValue.Item(lstKeepValue.SelectedIndex)
            lstPromptValue.SelectedItem = Nothing
        End If
        SetParametersButton()
    End Sub

    Private Sub lstPromptValue_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstPromptValue.SelectedIndexChanged
        If lstPromptValue.SelectedItem IsNot Nothing Then
            lstKeepValue.SelectedItem = Nothing
        Else
            ' The detail label is cleared only when this list's selection becomes empty.
            lblPromptDetail.Text = ""
        End If
        SetParametersButton()
    End Sub

    Private Sub lstKeepLink_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstKeepLink.SelectedIndexChanged
        If lstKeepLink.SelectedItem IsNot Nothing Then
            ' Same rule for the link lists: a selection here clears the break list selection
            ' before the link buttons are refreshed.
            lstBreakLink.SelectedItem = Nothing
        Else
            lblKeepLinkDetail.Text = ""
        End If
        SetLinksButton()
    End Sub

    Private Sub lstBreakLink_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstBreakLink.SelectedIndexChanged
        If lstBreakLink.SelectedItem IsNot Nothing Then
            lstKeepLink.SelectedItem = Nothing
        Else
            lblBreakLinkDetail.Text = ""
        End If
        SetLinksButton()
    End Sub

    Private Sub cmdPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrev.Click

    End Sub

End Class
