' Shows a changed design block next to its previous revision and lets the user accept, reject,
' hold, view the rationale, test impact, or email an inquiry about the change. A caller must call
' SetNode before showing the form. SetNode stores the node, design map and revision in fields,
' fills the diff control, and sets which buttons are enabled through CanApprove and CanTest. The
' handlers that finish the dialog write the outcome to m_result and hide the form instead of
' closing it, so the caller reads Result once the form is hidden. Reject swaps in a new design map
' node and then rewires links in any containing component through RejectInComponent.
Option Explicit On

Imports DranoTo
Public Class frmUpdateBlock
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Captions are assigned after InitializeComponent because the buttons do not exist before that
    ''' call; each caption comes from PublicShare's localized strings.
    ''' </summary>
    <CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122")> _
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        cmdHelp.Text = PublicShare.GetLocalizedString("cmdEmailInquiry")
        cmdReject.Text = PublicShare.GetLocalizedString("cmdReject")
        cmdAccept.Text = PublicShare.GetLocalizedString("cmdAccept")
        cmdImpact.Text = PublicShare.GetLocalizedString("cmdTestImpact")
        cmdPutOnHold1.Text = PublicShare.GetLocalizedString("cmdPutonhold")
        cmdRational.Text = PublicShare.GetLocalizedString("cmdRationale")
        'Add any initialization after the InitializeComponent() call.
        Me.Text = PublicShare.GetLocalizedString("txtDesignBlockUpdate")


    End Sub

#End Region
    ''' <summary>
    ''' Each member matches one button; Rational is the only one whose handler shows the form again
    ''' afterwards.
    ''' </summary>
    Enum enumUpdateResult
        Accept
        Reject
        PutOnHold
        Rational
        EmailInquiry
        TestImpact
    End Enum


    ''' <summary>
    ''' Starts as Accept, the first member, and SetNode resets it to Accept, so if the form is
    ''' closed without a deciding button, Result holds whatever was assigned last.
    ''' </summary>
    Dim m_result As enumUpdateResult
    Public ReadOnly Property Result() As enumUpdateResult
        Get
            Return m_result
        End Get
    End Property

    ''' <summary>
    ''' m_prev holds the previous revision, or Nothing when the revision is 0; cmdRational and
    ''' cmdHelp both depend on it.
    ''' </summary>
    Dim m_prev As DranoTo.KNNode
    Dim m_node As DranoTo.KNNode
    Dim m_GNode As KNGNode
    Dim m_Rev As Long
    Dim m_designmap As DranoTo.KNDesignMap

    ''' <summary>
    ''' The warning label is cleared first, so it shows text only when approval is denied. Example:
    ''' Value True, the map allows approval, and Brothers.Count is 2, so Accept ends up enabled and
    ''' Reject disabled.
    ''' </summary>
    Private WriteOnly Property CanApprove() As Boolean
        Set(ByVal Value As Boolean)
            lblWarning.Text = ""
            If Value Then
                If m_designmap Is Nothing Then
                    cmdReject.Enabled = True
                    cmdAccept.Enabled = True
                Else
                    If m_designmap.CanApprove Then
                        cmdReject.Enabled = True
                        cmdAccept.Enabled = True
                    Else
                        cmdReject.Enabled = False
                        cmdAccept.Enabled = False
                        lblWarning.Text = PublicShare.GetLocalizedString("str60003") 'Approval authority is needed to accept or reject.
                    End If
                End If
                ' Reject is disabled again here even after the map allowed it, for component nodes
                ' and for nodes whose revision is shared with brothers.
                If TypeOf m_GNode Is KNGComponent Then
                    cmdReject.Enabled = False
                End If
                If m_GNode.Brothers.Count > 1 Then
                    'This node shares the same rev. info with other nodes. Updating this node may require multiple confirmations.
                    cmdReject.Enabled = False
                End If
            Else
                cmdReject.Enabled = False
                cmdAccept.Enabled = False
                lblWarning.Text = PublicShare.GetLocalizedString("str60003") 'Approval authority is needed to accept or reject.
            End If

        End Set
    End Property

    Private WriteOnly Property CanTest() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                cmdImpact.Enabled = True
            Else
                cmdImpact.Enabled = False
            End If
        End Set
    End Property


    ''' <summary>
    ''' in_node, its DesignMapNode and that node's DesignMap are all dereferenced without checks, so
    ''' they must be set. CanApprove must run before the owner check below, because that check reads
    ''' cmdAccept.Enabled.
    ''' </summary>
    Public Sub SetNode(ByVal in_node As KNGNode, ByVal in_CanApprove As Boolean, ByVal in_CanTest As Boolean)
        m_result = enumUpdateResult.Accept
        m_designmap = in_node.DesignMapNode.DesignMap
        m_GNode = in_node
        m_node = in_node.KNNode
        m_Rev = m_GNode.DesignMapNode.Revision
        m_prev = Nothing
        DralaToControl1.ToText = m_node.FormatNode
        ' Revision 0 means there is no earlier revision, so the diff compares against empty text
        ' and m_prev stays Nothing.
        If m_Rev = 0 Then
            DralaToControl1.FromText = ""
        Else
            m_prev = m_node.GetRevision(m_Rev)
            DralaToControl1.FromText = m_prev.FormatNode
        End If
        DralaToControl1.Diff()

        CanApprove = in_CanApprove

        ' For a node owned by a map other than this one or the system map, and not marked
        ' "replaced by", Accept is switched off while the last change is uncommitted, and the
        ' str60002 warning replaces the one set by CanApprove.
        If ((m_node.OwnerID <> m_designmap.ID) AndAlso (m_node.OwnerID <> m_designmap.Project.GetSystemMapID) _
         AndAlso (Not m_node.ShortText.ToLower.StartsWith("replaced by"))) Then
            If (cmdAccept.Enabled And (Not m_GNode.DesignMapNode.IsLastChangeCommited)) Then
                cmdAccept.Enabled = False
                lblWarning.Text = PublicShare.GetLocalizedString("str60002")
            End If
        End If


        CanTest = in_CanTest


    End Sub




    Public Function OpenEmail(ByVal emailAddress As String, _
                              ByVal subject As String, _
                              ByVal body As String) As Boolean

        Dim strNewAddress As String
        Dim bOK As Boolean

        bOK = True

        strNewAddress = emailAddress

        ' The length test runs before Substring so a string shorter than 7 characters does not
        ' throw; the prefix test is case-insensitive, so "MAILTO:x" is left as it is.
        If strNewAddress.Length < 7 OrElse _
            LCase(strNewAddress.Substring(0, 7)) <> "mailto:" Then

            strNewAddress = "mailto:" + strNewAddress

        End If

        If subject <> "" Then
            strNewAddress = strNewAddress + "?" & "subject=" & subject
        End If

        If body <> "" Then
            strNewAddress = strNewAddress & IIf(subject = "", "?", "&")
            strNewAddress = strNewAddress + "body=" & body
        End If

        ' Any exception from Process.Start, such as no handler for the URI, makes the function
        ' return False instead of propagating.
        Try

            System.Diagnostics.Process.Start(strNewAddress)

        Catch
            'if invalid address/client specified, return false

            bOK = False

        End Try
        Return bOK

    End Function
    ''' <summary>
    ''' A "replaced by" node is resolved through ReplaceNode using its ID and DisplayText; any other
    ''' node has its change accepted on the design map node.
    ''' </summary>
    Private Sub cmdAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAccept.Click
        Dim gComp As KNGComponent = TryCast(m_GNode, KNGComponent)
        'Composite node
        If m_node.ShortText.ToLower.StartsWith("replaced by") Then
            m_GNode.DesignMapNode.DesignMap.Nodes.ReplaceNode(m_node.ID, m_node.DisplayText)
        Else
            m_GNode.DesignMapNode.AcceptNodeChange()
        End If
        m_result = enumUpdateResult.Accept
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' For a node owned by another map, a group or brother group that is a component not safe to
    ''' edit turns the reject into PutOnHold without asking the user. The brother loop stops at the
    ''' first brother in a component. When a component is involved, message 60005 is shown instead
    ''' of 20709.
    ''' </summary>
    Private Sub cmdReject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReject.Click
        'Check permission
        'Show confirmation, if yes
        Dim msgID As Integer = 20709
        Dim bIsInComponent As Boolean = False
        If m_GNode.KNNode.OwnerID <> m_designmap.ID Then
            If TypeOf (m_GNode.Group) Is KNGComponent Then
                Dim g As KNGComponent = CType(m_GNode.Group, KNGComponent)
                If Not g.SafeToEdit Then
                    m_result = enumUpdateResult.PutOnHold
                    Me.Visible = False
                    Return
                End If
                bIsInComponent = True
            End If
            If Not bIsInComponent Then
                For Each bnode As KNGNode In m_GNode.Brothers
                    If TypeOf (bnode.Group) Is KNGComponent Then
                        Dim g As KNGComponent = CType(bnode.Group, KNGComponent)
                        If Not g.SafeToEdit Then
                            m_result = enumUpdateResult.PutOnHold
                            Me.Visible = False
                            Return
                        End If
                        bIsInComponent = True
                        Exit For
                    End If
                Next
            End If
        End If
        If bIsInComponent Then msgID = 60005
        If PublicShare.KNMsgBox(msgID, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then


            'Reject change

            '    Reject the changes in component, if any
            '    Do not refresh GraphAll in component
            '    update status of component change node
            '    get the new node and map out in x,y
            Dim paramMap As ArrayList = Nothing
            Dim oldNode As DranoTo.KNDesignMapNode = m_GNode.DesignMapNode
            ' paramMap starts as Nothing and is handed to RejectNode and then to
            ' RejectInComponent, which remaps parameters only when it is not Nothing.
            Dim newNode As DranoTo.KNDesignMapNode = m_GNode.DesignMapNode.RejectNode(paramMap)
            ' A Nothing result means the reject did not happen; a message is shown, the form stays
            ' visible and Result is unchanged.
            If newNode Is Nothing Then
                PublicShare.KNMsgBox(60004)
                Return
            End If
            ' The node and each of its brothers are pointed at the same new design map node, and
            ' each one's component is rewired separately.
            m_GNode.DesignMapNode = newNode
            RejectInComponent(m_GNode, oldNode, newNode, paramMap)
            For Each bnode As KNGNode In m_GNode.Brothers
                bnode.DesignMapNode = newNode
                RejectInComponent(bnode, oldNode, newNode, paramMap)
            Next


            '    Refresh UI


            m_GNode.DrawAll()
            m_result = enumUpdateResult.Reject
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if any argument is Nothing, if the old and new IDs match, if the group is not a
    ''' component, or if the component is not safe to edit. Otherwise it replaces oldNode with
    ''' updatedNode in the component and moves the old node's links to newNode.
    ''' </summary>
    Private Sub RejectInComponent(ByVal updatedNode As KNGNode, _
                                  ByVal oldNode As DranoTo.KNDesignMapNode, _
                                  ByVal newNode As DranoTo.KNDesignMapNode, _
                                  ByVal paramMap As ArrayList)
        If Not (oldNode Is Nothing Or newNode Is Nothing Or updatedNode Is Nothing) Then
            If oldNode.ID <> newNode.ID Then
                If TypeOf updatedNode.Group Is KNGComponent Then
                    Dim bEdit As Boolean = False
                    Dim gc As KNGComponent = Nothing
                    Try

                        gc = CType(updatedNode.Group, KNGComponent)
                        bEdit = gc.beingEdit
                        If Not gc.SafeToEdit Then
                            Return
                        End If
                        ' The links are copied before RemoveNode, so the loop below works on the
                        ' set as it was before the old node was removed.
                        Dim links As New ArrayList
                        For Each l As DranoTo.KNLink In gc.Component.GetDesignMap.Links
                            links.Add(l)
                        Next
                        ' beingEdit stays True while the component is changed; it is set back to
                        ' False on the normal exit paths and restored to its earlier value if an
                        ' exception occurs.
                        gc.beingEdit = True
                        If Not gc.Component.RemoveNode(oldNode) Then
                            gc.beingEdit = False
                            Return
                        End If
                        gc.AddNode(updatedNode)

                        'using links in designmap instead of gc because gc was not synched with designmap    
                        For Each l As DranoTo.KNLink In links
                            ' For an outgoing link that transfers parameters, each paramMap entry
                            ' replaces parameter m.ID on the target node with the new node's
                            ' parameter m.MappedID. Target nodes not found in the map are skipped.
                            ' The link is then re-pointed at newNode and added again.
                            If l.FromNodeID = oldNode.ID Then
                                If l.LinkType.TransferParameter And Not paramMap Is Nothing Then
                                    Dim tn As DranoTo.KNDesignMapNode = gc.Component.GetDesignMap.Nodes.Item(l.ToNodeID)
                                    If tn Is Nothing Then Continue For
                                    For Each m As DranoTo.KNIDMap In paramMap
                                        tn.ReplaceParameter(m.ID, newNode.KNNode.Parameters.Item(m.MappedID), New ArrayList)
                                    Next
                                End If
                                l.FromNodeID = newNode.ID
                                gc.Component.AddLink(l)
                            End If
                            ' Incoming links are re-pointed and added again the same way, without
                            ' any parameter remapping.
                            If l.ToNodeID = oldNode.ID Then
                                l.ToNodeID = newNode.ID
                                gc.Component.AddLink(l)
                            End If
                        Next
                        gc.beingEdit = False
                    Catch ex As Exception
                        If Not gc Is Nothing Then gc.beingEdit = bEdit
                        PublicShare.KNMsgBox(60004)
                    End Try
                End If
            End If
        End If
    End Sub
    Private Sub cmdPutOnHold1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPutOnHold1.Click
        m_result = enumUpdateResult.PutOnHold
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' The form is hidden while the rationale view is open and then shown again, so the dialog
    ''' stays open with Result set to Rational. With no previous revision, the prototype text is
    ''' empty.
    ''' </summary>
    Private Sub cmdRational_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRational.Click
        Dim s_proto As String
        Dim s_new As String = m_node.FormatNode
        If m_prev Is Nothing Then
            s_proto = ""
        Else
            s_proto = m_prev.FormatNode
        End If
        Me.Visible = False
        m_node.ShowActionAnswers(s_proto, s_new)
        m_result = enumUpdateResult.Rational
        Me.Visible = True
    End Sub

    Private Sub cmdImpact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImpact.Click
        m_result = enumUpdateResult.TestImpact
        Me.Visible = False
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim strSubject As String = PublicShare.GetLocalizedString("emailSubject")
        ' Only the project URL, map name and block texts are escaped with EscapeDataString; the
        ' localized labels are not. %0A%0D is already escaped, so it passes through as the line
        ' break in the mail body.
        Dim strBody As String = PublicShare.GetLocalizedString("emailProjectName") + "   " + System.Uri.EscapeDataString(If(m_designmap.Project.URL, "")) + "%0A%0D" + _
                                PublicShare.GetLocalizedString("emailDesignMapName") + "   " + System.Uri.EscapeDataString(If(m_designmap.Name, "")) + "%0A%0D" + _
                                PublicShare.GetLocalizedString("emailBlockName") + "   " + System.Uri.EscapeDataString(m_node.ShortText) + "(" + System.Uri.EscapeDataString(m_node.DisplayText) + ")"
        ' The inquiry goes to the creator of the previous revision, so the button does nothing
        ' when m_prev is Nothing.
        If Not m_prev Is Nothing Then
            Dim u As DranoTo.KNUser = PublicShare.GetUserbyId(m_prev.CreateUserID)
            If Not u Is Nothing Then
                ' If the mail client cannot be started, the form stays open and Result is
                ' unchanged.
                If Not OpenEmail(u.Email, strSubject, strBody) Then
                    Return
                End If
            Else
                ' If the user is not found, only message 20708 is shown, but the dialog still
                ' finishes as EmailInquiry.
                PublicShare.KNMsgBox(20708)
            End If
            m_result = enumUpdateResult.EmailInquiry
            Me.Visible = False
        End If
    End Sub


    Private Sub frmUpdateBlock_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
    End Sub
End Class
