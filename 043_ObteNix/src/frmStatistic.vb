''' <summary>
''' Shows a dialog that summarizes a design view's statistics. The constructor fills the fixed
''' captions from localized string lookups. The write-only ViewStatistic property then copies the
''' summary fields and counts into labels, and fills two list views with one row per node type and
''' per link type. The form is filled by setting ViewStatistic after construction, and the OK button
''' closes it.
''' </summary>
Public Class frmStatistic
    Inherits System.Windows.Forms.Form

    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        Button1.Text = GetLocalizedString("OKButton")
        GroupBox1.Text = GetLocalizedString("DesignLinks")
        frameNodes.Text = GetLocalizedString("DesignBlocks")
        colLinkTypes.Text = GetLocalizedString("LinkTypeHeader")
        ColLinksCount.Text = GetLocalizedString("CountHeader")
        ColNodeTypes.Text = GetLocalizedString("BlockTypeHeader")
        ColNodesCount.Text = GetLocalizedString("CountHeader")
        Label9.Text = GetLocalizedString("Native")
        Label11.Text = GetLocalizedString("Total")
        Label1.Text = GetLocalizedString("Native")
        Label6.Text = GetLocalizedString("Total")
        Label14.Text = GetLocalizedString("CreateTime")
        Label7.Text = GetLocalizedString("Machine")
        Label10.Text = GetLocalizedString("Editor")
        Label2.Text = GetLocalizedString("Name")
        Label12.Text = GetLocalizedString("Project")
        Me.Text = GetLocalizedString("DependencyMapStatistics")
    End Sub

    Public WriteOnly Property ViewStatistic() As DesignViewStatistic
        Set(ByVal Value As DesignViewStatistic)
            ' A Nothing value returns at once, leaving every label and list as the designer set
            ' them.
            If Value Is Nothing Then Return
            Dim nodetypestat As DesignViewStatistic.NodeTypeStatistic
            Dim linktypestat As DesignViewStatistic.LinkTypeStatistic
            'Summary info
            lblName.Text = Value.Name
            lblProject.Text = Value.ProjectPath
            lblEditor.Text = Value.Editor
            lblCreateTime.Text = Value.CreateTime

            ' CStr turns the numeric counts into text for the labels.
            lblViewNodes.Text = CStr(Value.ViewNodes)
            lblViewLinks.Text = CStr(Value.ViewLinks)
            lblDMNodes.Text = CStr(Value.DMNodes)
            lblCheckOutMachine.Text = Value.CheckOutMachine
            lblDMLinks.Text = CStr(Value.DMLinks)
            lblDMNodes.Text = CStr(Value.DMNodes)

            ' An empty node-type collection hides its list view instead of showing an empty grid;
            ' otherwise each entry becomes a row with the type name first and its count as a
            ' subitem.
            If Value.NodeTypesStatistic.Count > 0 Then
                If Value.NodeTypesStatistic.Count > 5 Then
                    ColNodesCount.Width = 50
                Else
                    ColNodesCount.Width = 50
                End If
                For Each nodetypestat In Value.NodeTypesStatistic
                    lvwNodeTypeStat.Items.Add(nodetypestat.NodeType).SubItems.Add(CStr(nodetypestat.Count))
                Next
                lvwNodeTypeStat.Visible = True
            Else
                lvwNodeTypeStat.Visible = False
            End If
            ' Link types follow the same rule, using LinkTypeName for the first column.
            If Value.LinkTypesStatistic.Count > 0 Then
                If Value.LinkTypesStatistic.Count > 5 Then
                    ColLinksCount.Width = 50
                Else
                    ColLinksCount.Width = 50
                End If
                For Each linktypestat In Value.LinkTypesStatistic
                    lvwLinkTypeStat.Items.Add(linktypestat.LinkTypeName).SubItems.Add(CStr(linktypestat.Count))
                Next
                lvwLinkTypeStat.Visible = True
            Else
                lvwLinkTypeStat.Visible = False
            End If
        End Set
    End Property

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Closing sets no dialog result here.
        Me.Close()
    End Sub
End Class
