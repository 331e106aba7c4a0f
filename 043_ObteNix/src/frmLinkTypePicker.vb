' Lets the user choose the link type for a graph link and, where allowed, reverse its direction.
' SetLink stores the link and its direction permissions, reversing it first if only backward is
' allowed, then SetForm fills the list with the link types that suit the current endpoints. OK
' writes a new link record from the current endpoints and the chosen type, while Cancel clears
' Link. Both only hide the form, so the caller can read Link afterwards, where Nothing means
' cancelled.
Imports Lassalle.Flow
Imports DranoTo
Public Class frmLinkTypePicker

    Private m_Link As KNGLink      ' The link
    Private m_CanForward, m_CanBackward As Boolean    ' Reversing allowed and possible (Valid)

    Friend m_ObteNix As ObteNix
    '++
    '------------------------------------------
    Public Sub New(ByVal in_ObteNix As ObteNix)
        m_ObteNix = in_ObteNix
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = PublicShare.GetLocalizedString("strLinkType")
        Me.cmdReverse.Text = PublicShare.GetLocalizedString("strReverseDirection")
        Me.cmdOK.Text = PublicShare.GetLocalizedString("strOK")
        Me.cmdCancel.Text = PublicShare.GetLocalizedString("strCancel")

    End Sub

    '++
    '------------------------------------------
    Private Function SetForm(ByVal in_Link As KNGLink) As Boolean
        ' The default type is the link's existing type when it has one, otherwise the system
        ' default for the origin and destination node types.
        Dim orgnode As KNGNode = in_Link.Org, dstnode As KNGNode = in_Link.Dst
        Dim lt As KNLinkType, canadd As Boolean, defaultlt As KNLinkType
        Dim firstlt As KNLinkType = Nothing
        lstLinkTypes.Items.Clear()

        If in_Link.KNLink Is Nothing Then
            defaultlt = PublicShare.g_system.GetLinkTypes().GetDefaultLinkType(orgnode.KNNode.NodeType.ID, dstnode.KNNode.NodeType.ID)
        Else
            If in_Link.KNLink.LinkType Is Nothing Then
                defaultlt = PublicShare.g_system.GetLinkTypes().GetDefaultLinkType(orgnode.KNNode.NodeType.ID, dstnode.KNNode.NodeType.ID)
            Else
                defaultlt = in_Link.KNLink.LinkType
            End If
        End If
        For Each lt In PublicShare.g_linkTypes
            If Not lt.IsForViewerOnly Then
                canadd = False
                ' Types that transfer a parameter are offered only when the affected endpoint is
                ' owned. That endpoint is the destination when the type follows the link direction
                ' and the origin otherwise. All other non-viewer types are always offered.
                If lt.TransferParameter Then
                    If lt.AffectAsDirection Then
                        If dstnode.BeenOwned Then canadd = True
                    Else
                        If orgnode.BeenOwned Then canadd = True
                    End If
                Else
                    canadd = True
                End If
                If canadd Then
                    If firstlt Is Nothing Then firstlt = lt
                    lstLinkTypes.Items.Add(lt)
                    ' The match is by name rather than by reference, so a default type that is a
                    ' different instance with the same name still gets selected.
                    If (defaultlt IsNot Nothing) AndAlso (lt.Name = defaultlt.Name) Then
                        lstLinkTypes.SelectedItem = lt
                    End If
                End If
            End If
        Next
        ' When no type matched the default, the first offered type is selected so that OK has a
        ' type to use.
        If (lstLinkTypes.Items.Count > 0 And lstLinkTypes.SelectedItem Is Nothing) Then
            lstLinkTypes.SelectedItem = firstlt
        End If

        Return True
    End Function
    '++
    '------------------------------------------
    Public ReadOnly Property Link() As KNGLink
        Get
            Return m_Link
        End Get
    End Property
    Public Sub SetLink(ByVal in_link As KNGLink, ByVal in_CanForward As Boolean, ByVal in_CanBackward As Boolean)
        m_Link = in_link
        m_CanForward = in_CanForward
        m_CanBackward = in_CanBackward
        ' If neither direction is allowed, the list is not filled at all. The Reverse button works
        ' only when both directions are allowed.
        If m_CanForward Then
            SetForm(m_Link)
        Else
            If m_CanBackward Then
                ' Reversing swaps the endpoints, so the available types are recomputed for the new
                ' origin and destination.
                m_Link.Reverse()
                m_Link.Org.DrawColor = Color.Blue
                m_Link.Dst.DrawColor = Color.LightGreen
                SetForm(m_Link)
            End If
        End If
        cmdReverse.Enabled = m_CanForward And m_CanBackward
    End Sub
    '++
    '--------------------------------------------
    Private Sub cmdReverse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReverse.Click
        m_Link.Reverse()
        m_Link.Org.DrawColor = Color.Blue
        m_Link.Dst.DrawColor = Color.LightGreen
        SetForm(m_Link)
    End Sub
    '++
    '--------------------------------------------
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' A fresh link record replaces any existing one, and its node IDs come from the endpoints
        ' as they stand now, after any reversal.
        Dim l As New KNLink()
        m_Link.KNLink = l
        Dim orgnode As KNGNode = m_Link.Org, dstnode As KNGNode = m_Link.Dst
        m_Link.KNLink.FromNodeID = orgnode.ID
        m_Link.KNLink.ToNodeID = dstnode.ID
        m_Link.KNLink.LinkType = CType(lstLinkTypes.SelectedItem, KNLinkType)
        Me.Visible = False
    End Sub
    '++
    '--------------------------------------------
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' Clearing the link is how the caller learns that the dialog was cancelled.
        m_Link = Nothing
        Me.Visible = False
    End Sub
    '++
    '--------------------------------------------
    Private Sub lstLinkTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstLinkTypes.SelectedIndexChanged
        Dim lt As KNLinkType = CType(lstLinkTypes.SelectedItem, KNLinkType)
        If lt IsNot Nothing Then
            ' The graph link's caption follows the selection as it changes, and is blank when
            ' nothing is selected.
            m_Link.Text = lt.ToString()
        Else
            m_Link.Text = ""
        End If
    End Sub

    Private Sub OnLinkListDblClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstLinkTypes.MouseDoubleClick
        ' A double-click acts like OK only when a type is selected.
        If lstLinkTypes.SelectedItem IsNot Nothing Then
            cmdOK_Click(Nothing, Nothing)
        End If
    End Sub
End Class
