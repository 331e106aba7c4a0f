''' <summary>
''' A dialog that edits one KNCustomziedFilter in place: which link types and node types it
''' includes, its direction, and an ordered list of condition rows. The caller should set IsClosure
''' before Filter, because the Filter setter runs Setup, which reads m_isClosure to decide whether
''' to load the direction into cboType. Setup fills the checked lists from g_linkTypes and
''' g_nodeTypes and the name combo from g_filters, with m_setup raised so that guarded change
''' handlers ignore the loading. After that, control events write straight into m_filter, so OK and
''' Cancel only set DialogResult and earlier edits stay on the object either way. Save, New and
''' Remove go through g_filters to store, reset or drop named filters.
''' </summary>
Friend Class frmCustomFilter
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        '預設呼叫 NewComponent() 之後的任何初始設定
        Label1.Text = GetLocalizedString("NameLabel")
        Label2.Text = GetLocalizedString("TypeLabel")
        ' Item order matters: index 0 and 1 here are the values exchanged with m_filter.Direction
        ' in Setup and SetDirection.
        cboType.Items.AddRange(New Object() {GetLocalizedString("strObjectsIAffect"), GetLocalizedString("strObjectsAffectMe")})
        Label4.Text = GetLocalizedString("strBlock")
        TabPage1.Text = GetLocalizedString("strLinks")
        TabPage2.Text = GetLocalizedString("strBlocks")
        btnUp.Text = GetLocalizedString("strUp")
        btnDown.Text = GetLocalizedString("strDown")
        GroupBox1.Text = GetLocalizedString("strNewCriteria")
        cboName.Items.AddRange(New Object() {GetLocalizedString("strName"), GetLocalizedString("strContent")})
        btnAdd.Text = GetLocalizedString("strAdd")
        btnRemove.Text = GetLocalizedString("strRemove")
        Label3.Text = GetLocalizedString("strTypes")
        Label5.Text = GetLocalizedString("strCriteria")
        btnOK.Text = GetLocalizedString("OKButton")
        btnCancel.Text = GetLocalizedString("CancelButton")
        btnSave.Text = GetLocalizedString("SaveButton")
        btnNew.Text = GetLocalizedString("NewButton")
        btnFilterRemove.Text = GetLocalizedString("RemoveButton")
        btnSelectAllLinks.Text = GetLocalizedString("SelectAllButton")
        btnResetAllLinks.Text = GetLocalizedString("ResetAllButton")
        btnResetAllBlocks.Text = GetLocalizedString("ResetAllButton")
        btnSelectAllBlocks.Text = GetLocalizedString("SelectAllButton")
        Me.Text = GetLocalizedString("strSetUpCustomFilter")
    End Sub

#End Region

    ''' <summary>
    ''' The object handed in by the caller; later actions replace its content through CopyFrom but
    ''' never the reference.
    ''' </summary>
    Private m_filter As KNCustomziedFilter
    ''' <summary>
    ''' True only while Setup reloads controls, so the guarded combo handlers skip writing
    ''' programmatic changes back into m_filter.
    ''' </summary>
    Private m_setup As Boolean
    Private m_isClosure As Boolean

#Region " API "

    ''' <summary>
    ''' In closure mode the type combo is locked showing "Both", and Setup does not load the
    ''' direction into it.
    ''' </summary>
    Public WriteOnly Property IsClosure() As Boolean
        Set(ByVal Value As Boolean)
            m_isClosure = Value
            If Not m_isClosure Then
                cboType.Enabled = True
            Else
                cboType.Enabled = False
                cboType.Text = "Both"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning a filter immediately rebuilds every control from it.
    ''' </summary>
    Public WriteOnly Property Filter() As KNCustomziedFilter
        Set(ByVal Value As KNCustomziedFilter)
            m_filter = Value
            Setup()
        End Set
    End Property

#End Region

#Region " Worker "

    Private Sub Setup()
        m_setup = True
        If Not m_isClosure Then
            ' Direction is used directly as the combo index.
            cboType.SelectedIndex = m_filter.Direction
        End If
        Dim t As KNLinkType
        lstLinks.Items.Clear()
        For Each t In g_linkTypes()
            ' Each link type starts checked when the filter already holds one with the same Name.
            lstLinks.Items.Add(t, IsLinkSelected(t))
        Next
        Dim n As KNNodeType
        lstBlocks.Items.Clear()
        For Each n In g_nodeTypes()
            lstBlocks.Items.Add(n, IsNodeSelected(n))
        Next
        Dim f As KNFilter
        cboFilterName.Items.Clear()
        For Each f In g_filters().Filters
            cboFilterName.Items.Add(f.Name)
        Next
        ' Setting Text here raises TextChanged, which is unguarded and writes this same name back.
        cboFilterName.Text = m_filter.Name
        ShowCriteria()
        m_setup = False
    End Sub

    ''' <summary>
    ''' Rebuilds the condition list so row N always matches BlockSearchSettings(N), which Remove, Up
    ''' and Down rely on; only the first row omits MajorOperator, since there is no earlier row to
    ''' join it to.
    ''' </summary>
    Private Sub ShowCriteria()
        lstCondition.Items.Clear()
        Dim c As KNConditionSection
        Dim index As Integer = 0
        For Each c In m_filter.BlockSearchSettings
            If index = 0 Then
                lstCondition.Items.Add(c.Operand1 & " " & c.MinorOperator & " " & c.Operand2)
            Else
                lstCondition.Items.Add(c.MajorOperator & " " & c.Operand1 & " " & c.MinorOperator & " " & c.Operand2)
            End If
            index = index + 1
        Next
    End Sub

    ''' <summary>
    ''' Matches by Name rather than by reference, so separate instances of the same type count as
    ''' selected.
    ''' </summary>
    Private Function IsLinkSelected(ByVal in_nt As KNLinkType) As Boolean
        Dim nt As KNLinkType
        For Each nt In m_filter.LinkTypes
            If nt.Name = in_nt.Name Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Node types are matched by ID rather than by Name.
    ''' </summary>
    Private Function IsNodeSelected(ByVal in_nt As KNNodeType) As Boolean
        Dim nt As KNNodeType
        For Each nt In m_filter.NodeTypes
            If nt.ID = in_nt.ID Then Return True
        Next
        Return False
    End Function


#End Region

#Region " Controls "

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub lstLinks_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstLinks.SelectedIndexChanged

    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' A joining operator is required unless the list is empty, so the first condition can be
        ' added without one; the name, operator and value are always required.
        If (cboMain.Text <> "" Or m_filter.BlockSearchSettings.Count = 0) And cboName.Text <> "" And _
            txtValue.Text <> "" And cboOp.Text <> "" Then
            Dim con As New KNConditionSection
            con.MajorOperator = cboMain.Text
            con.MinorOperator = cboOp.Text
            con.Operand1 = cboName.Text
            con.Operand2 = txtValue.Text
            m_filter.BlockSearchSettings.Add(con)
            ShowCriteria()
            ' Inputs are cleared only after a successful add, so an incomplete entry stays on
            ' screen for correction.
            cboMain.Text = ""
            cboName.Text = ""
            cboOp.Text = ""
            txtValue.Text = ""
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If lstCondition.SelectedIndex <> -1 Then
            ' The selected row index is the condition's index because ShowCriteria keeps them
            ' aligned.
            m_filter.BlockSearchSettings.RemoveAt(lstCondition.SelectedIndex)
            ShowCriteria()
        End If

    End Sub

    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click
        ' Index 0 cannot move up. For example, index 2 is removed and reinserted at 1, swapping
        ' with the row above; ShowCriteria then clears the selection.
        If lstCondition.SelectedIndex > 0 Then
            Dim index As Integer = lstCondition.SelectedIndex
            Dim cs As KNConditionSection = m_filter.BlockSearchSettings(index)
            m_filter.BlockSearchSettings.RemoveAt(index)
            m_filter.BlockSearchSettings.Insert(index - 1, cs)
            ShowCriteria()
        End If
    End Sub

    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click
        ' The last row cannot move down; otherwise Insert would target one past the end.
        If lstCondition.SelectedIndex <> -1 And lstCondition.SelectedIndex < lstCondition.Items.Count - 1 Then

            Dim index As Integer = lstCondition.SelectedIndex
            Dim cs As KNConditionSection = m_filter.BlockSearchSettings(index)
            m_filter.BlockSearchSettings.RemoveAt(index)
            m_filter.BlockSearchSettings.Insert(index + 1, cs)
            ShowCriteria()

        End If
    End Sub

    Private Sub lstLinks_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lstLinks.ItemCheck
        ' e.NewValue is the state about to be applied, so the filter is updated before the list
        ' shows the new check.
        Dim t As KNLinkType = lstLinks.Items.Item(e.Index)
        If e.NewValue = CheckState.Checked Then
            If Not IsLinkSelected(t) Then
                m_filter.LinkTypes.Add(t)
            End If
        Else
            If IsLinkSelected(t) Then
                m_filter.LinkTypes.Remove(t)
            End If
        End If
    End Sub

    Private Sub lstBlocks_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lstBlocks.ItemCheck
        ' Same pattern as the link list, but matched by ID through IsNodeSelected.
        Dim nt As KNNodeType = lstBlocks.Items.Item(e.Index)
        If e.NewValue = CheckState.Checked Then
            If Not IsNodeSelected(nt) Then
                m_filter.NodeTypes.Add(nt)
            End If
        Else
            If IsNodeSelected(nt) Then
                m_filter.NodeTypes.Remove(nt)
            End If
        End If
    End Sub

    Private Sub cboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged
        ' Skipped during Setup so that loading the stored direction does not call SetDirection
        ' again.
        If Not m_setup Then
            m_filter.SetDirection(cboType.SelectedIndex)
        End If
    End Sub

#End Region

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' The typed name is applied before saving, then the shared list is refreshed so the new
        ' name can be found.
        m_filter.Name = cboFilterName.Text
        m_filter.Save()
        g_filters().Refresh()
    End Sub

    Private Sub cboFilterName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFilterName.SelectedIndexChanged
        If Not m_setup Then
            ' Picking a saved filter copies its content into m_filter and reloads; nothing happens
            ' when the lookup returns Nothing or returns the object already being edited.
            Dim f As KNFilter = g_filters.GetFilter(cboFilterName.Text)
            If Not f Is m_filter And f IsNot Nothing Then
                m_filter.CopyFrom(f)
                Setup()
            End If
        End If
    End Sub

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click
        Dim name As String = "NewFilter"
        ' Only the edited object is reset; stored filters are untouched until Save.
        m_filter.CopyFrom(New KNCustomziedFilter(name))
        Setup()
    End Sub

    Private Sub btnFilterRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilterRemove.Click
        Dim f As KNFilter = g_filters.GetFilter(m_filter.Name)
        ' Removal happens only when the stored entry under this name is this very object, so an
        ' edited copy cannot delete another filter; the dialog then continues with a blank filter.
        If f Is m_filter Then
            g_filters().Remove(f)
            g_filters.Refresh()
            m_filter.CopyFrom(New KNCustomziedFilter("NewFilter"))
            Setup()
        End If
    End Sub

    Private Sub btnSelectAllLinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAllLinks.Click
        Dim i As Integer
        For i = 0 To lstLinks.Items.Count - 1
            ' SetItemChecked raises ItemCheck, so m_filter is updated through lstLinks_ItemCheck
            ' rather than here.
            lstLinks.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub btnResetAllLinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetAllLinks.Click
        Dim i As Integer
        For i = 0 To lstLinks.Items.Count - 1
            ' Unchecking each item removes its link type from the filter through the same
            ' ItemCheck handler.
            lstLinks.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub btnSelectAllBlocks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAllBlocks.Click
        Dim i As Integer
        For i = 0 To lstBlocks.Items.Count - 1
            ' The node list is filled through lstBlocks_ItemCheck in the same way.
            lstBlocks.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub btnResetAllBlocks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetAllBlocks.Click
        Dim i As Integer
        For i = 0 To lstBlocks.Items.Count - 1
            lstBlocks.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub cboFilterName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFilterName.TextChanged
        ' The name follows every keystroke, even before Save and even during Setup, since this
        ' handler has no m_setup guard.
        m_filter.Name = cboFilterName.Text
    End Sub
End Class
