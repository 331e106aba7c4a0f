' Dialog that finds the design map's own nodes whose default parameters are out of date and shows
' a text diff of each node before and after syncing. SetDesignMap must run before the form is
' shown; it fills the shared outOfDateNodes list, and a False result means there is nothing to
' show. Accepting writes freshly synced clones back into those same nodes.
Option Strict On
Partial Public Class frmUpdateDefaultParams
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    Public Sub New()
        ' These defaults mean any close other than a successful Accept reports Cancel and Reject.
        DialogResult = Windows.Forms.DialogResult.Cancel
        m_result = enumUpdateResult.Reject
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        cmdAccept.Text = GetLocalizedString("AcceptButton")
        cmdIgnore.Text = GetLocalizedString("CancelButton")
        txtWarning.Text = GetLocalizedString("strDefParamsOutOfDate")
        Text = GetLocalizedString("strDesignBlockUpdate")

    End Sub
#End Region

    Public Enum enumUpdateResult
        Accept = 0
        Reject
        PutOnHold
        Rational
        EmailInquiry
        TestImpact
    End Enum

    Dim m_prev As KNNode
    Dim m_node As KNNode
    Dim m_rev As Long

    Public ReadOnly Property Result() As enumUpdateResult
        Get
            Return m_result
        End Get
    End Property


    Private WriteOnly Property CanApprove() As Boolean
        Set(ByVal Value As Boolean)
            cmdAccept.Enabled = Value
        End Set
    End Property

    Private WriteOnly Property CanTest() As Boolean
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Dim outOfDateNodes As ArrayList
    Dim m_designmap As KNDesignMap
    Dim m_result As enumUpdateResult


    Public Function SetDesignMap(ByVal in_dm As KNDesignMap) As Boolean

        Dim strFrom As String = ""
        Dim strTo As String = ""
        m_designmap = in_dm

        outOfDateNodes = New ArrayList

        For Each dmn As KNDesignMapNode In in_dm.Nodes
            ' Skips entries with no KNNode, nodes already up to date, and nodes owned by a
            ' different map.
            If Not dmn.KNNode Is Nothing AndAlso Not dmn.KNNode.IsDefParamsUpToDate AndAlso dmn.KNNode.OwnerID = in_dm.ID Then
                outOfDateNodes.Add(dmn)
                ' Syncing a clone leaves the live node unchanged until Accept, so the two
                ' formatted texts give the from and to sides of the diff.
                Dim n As KNNode = dmn.KNNode.Clone

                n.SyncDefaultParameters()

                strFrom &= dmn.KNNode.FormatNode & vbCrLf
                strTo &= n.FormatNode & vbCrLf
            End If
        Next

        If outOfDateNodes.Count = 0 Then
            Return False
        Else
            Me.DralaToControl1.FromText = strFrom
            Me.DralaToControl1.ToText = strTo
            DralaToControl1.Diff()
            Return True
        End If

    End Function

    Private Sub cmdAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAccept.Click

        Try

            For Each dmn As KNDesignMapNode In outOfDateNodes
                ' Each clone is rebuilt and synced again here rather than kept from SetDesignMap,
                ' then applied through Update with False.
                Dim n As KNNode = dmn.KNNode.Clone
                n.SyncDefaultParameters()
                n.NoActionDlg = True
                dmn.Update(n, False)

            Next

            DialogResult = Windows.Forms.DialogResult.OK
            m_result = enumUpdateResult.Accept

            outOfDateNodes = Nothing
            Me.Close()

        Catch ex As Exception
            ' A failure partway leaves earlier nodes already updated, while Result stays Reject.
            DialogResult = Windows.Forms.DialogResult.Abort
        End Try
    End Sub


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIgnore.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
