' Lists a set of links that run between two groups of a design map as rows of link type, node,
' direction and node. The two group columns are titled from the first link, and the form's height
' is fitted to the row count. DesignMap must be set before SetupLinks, because each row looks up
' its node names in that map.
Imports DranoTo

Public Class frmGroupLinks
    Private m_designmap As KNDesignMap
    '++
    '-----------------------------------------------
    Public WriteOnly Property DesignMap() As KNDesignMap
        Set(ByVal Value As KNDesignMap)
            m_designmap = Value
        End Set
    End Property
    '++
    '-----------------------------------------------
    Public Sub SetupLinks(ByVal in_Links As ArrayList)
        ' An empty list leaves the columns, rows and form size unchanged.
        If in_Links.Count > 0 Then
            Dim kngl As KNGLink = CType(in_Links.Item(0), KNGLink)
            ' The first link's origin and destination groups serve as the left and right groups
            ' for every row, so column 1 always belongs to group A.
            Dim groupa As KNGGroup = kngl.Org.Group, groupb As KNGGroup = kngl.Dst.Group

            If groupa IsNot Nothing Then lvwLinks.Columns(1).Text = groupa.Text
            If groupb IsNot Nothing Then lvwLinks.Columns(3).Text = groupb.Text
            Dim knl As KNLink
            Dim nodea, nodeb As String
            Dim one As ListViewItem
            Dim nc As Integer
            For Each kngl In in_Links
                knl = kngl.KNLink
                ' Node IDs are resolved through the design map, and the short text of each node is
                ' what appears in the row.
                nodea = m_designmap.Nodes().Item(knl.FromNodeID).KNNode.ShortText
                nodeb = m_designmap.Nodes().Item(knl.ToNodeID).KNNode.ShortText
                one = lvwLinks.Items.Add(knl.LinkType.Name)
                ' A duplicate link is shown in stored order with "Dup" instead of an arrow,
                ' whatever its direction relative to group A.
                If kngl.IsDuplicateLink Then
                    one.SubItems.Add(nodea)
                    one.SubItems.Add("Dup")
                    one.SubItems.Add(nodeb)
                Else
                    ' When the link starts in group B, its nodes are swapped so group A's node
                    ' stays in column 1, and "<--" shows that the link points back toward A.
                    If kngl.Org.Group Is groupa Then
                        one.SubItems.Add(nodea)
                        one.SubItems.Add("-->")
                        one.SubItems.Add(nodeb)
                    Else
                        one.SubItems.Add(nodeb)
                        one.SubItems.Add("<--")
                        one.SubItems.Add(nodea)
                    End If
                End If
                nc += 1
            Next
            ' Below ten rows the height grows 20 per row, so 3 links give 20 + 60 = 80. From ten
            ' rows on, the height is capped at 220 and the width grows by 20.
            If nc < 10 Then
                Me.Size = New Size(Me.Size.Width, 20 + 20 * nc)
            Else
                Me.Size = New Size(Me.Size.Width + 20, 220)
            End If

        End If
    End Sub
    '++
    '-----------------------------------------------
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
